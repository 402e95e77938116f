// Stand-in for the Grasshopper host SDK: the document and its solve loop.
using System;
using System.Collections.Generic;
using System.Linq;

namespace Grasshopper.Kernel
{
    public partial class GH_Document
    {
        public delegate void GH_ScheduleDelegate(GH_Document doc);

        readonly List<GH_DocumentObject> m_objects = new List<GH_DocumentObject>();
        readonly List<GH_ScheduleDelegate> m_scheduled = new List<GH_ScheduleDelegate>();
        bool m_solving, m_pending;

        public bool AddObject(GH_DocumentObject obj, bool update)
        {
            if (obj == null || m_objects.Contains(obj)) return false;
            m_objects.Add(obj);
            obj.m_document = this;
            obj.AddedToDocument(this);
            obj.ExpireSolution(update);
            return true;
        }

        public bool RemoveObject(GH_DocumentObject obj, bool update)
        {
            if (!m_objects.Remove(obj)) return false;
            var active = obj as GH_ActiveObject;
            if (active != null)
            {
                foreach (IGH_Param p in active.InputParams) p.RemoveAllSources();
                foreach (IGH_Param p in active.OutputParams) foreach (IGH_Param r in p.Recipients.ToList()) r.RemoveSource(p);
            }
            obj.RemovedFromDocument(this);
            obj.m_document = null;
            if (update) NewSolution(false);
            return true;
        }

        /// <summary>Solves every expired object, sources first. Requests made during a solution are ignored.</summary>
        public void NewSolution(bool expireAllObjects)
        {
            if (m_solving) return;
            m_solving = true;
            try
            {
                if (expireAllObjects) foreach (var a in m_objects.OfType<GH_ActiveObject>()) a.ExpireSolution(false);
                foreach (var a in m_objects.OfType<GH_ActiveObject>().ToList()) Solve(a);
            }
            finally { m_solving = false; }
        }

        void Solve(GH_ActiveObject a)
        {
            if (!a.m_expired) return;
            a.m_expired = false;
            foreach (IGH_Param p in a.InputParams.ToList())
                foreach (IGH_Param s in p.Sources) { var src = s.OwnerObject as GH_ActiveObject; if (src != null) Solve(src); }
            a.ComputeData();
        }

        /// <summary>Queues the callback; the host runs it later and then a new solution (see RunScheduledSolutions).</summary>
        public void ScheduleSolution(int delay, GH_ScheduleDelegate callback)
        {
            if (callback != null) m_scheduled.Add(callback);
            m_pending = true;
        }

        /// <summary>Stand-in host pump: runs pending scheduled solutions (callbacks, then a new solution)
        /// until none is scheduled or maxSolutions have run; returns how many ran.</summary>
        public int RunScheduledSolutions(int maxSolutions)
        {
            int n = 0;
            while (m_pending && n < maxSolutions)
            {
                var callbacks = m_scheduled.ToList();
                m_scheduled.Clear();
                m_pending = false;
                foreach (var cb in callbacks) cb(this);
                NewSolution(false);
                n++;
            }
            return n;
        }
    }
}
