/*
 * Keeps particles in three parallel lists indexed by particle number: start holds the positions
 * Restart returns to, pos the current ones, and vel the velocities only MomentumStep uses. Goals
 * are first matched to particles with AssignPIndex; every step and GetOutput skip goals whose
 * PIndex is still null. Each step runs the active goals' Calculate on a snapshot of the positions.
 * Moves then averages their weighted moves per particle and per axis, and Advance applies the
 * result and records how far the particles moved.
 */
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;
using Grasshopper.Kernel.Types;
using Rhino.Geometry;

namespace KangarooSolver
{
    /// <summary>Particles moved by goals: each step moves every particle by the weighted average of the goals' moves on it.</summary>
    public class PhysicalSystem
    {
        readonly List<Point3d> start = new List<Point3d>();
        readonly List<Point3d> pos = new List<Point3d>();
        readonly List<Vector3d> vel = new List<Vector3d>();
        int iterations;
        double vSum;

        public int ParticleCount() { return pos.Count; }
        public int GetIterations() { return iterations; }
        /// <summary>Mean squared movement of the particles in the last step.</summary>
        public double GetvSum() { return vSum; }

        public void AddParticle(Point3d p, double mass)
        {
            start.Add(p);
            pos.Add(p);
            vel.Add(Vector3d.Zero);
        }

        public void ClearParticles()
        {
            start.Clear(); pos.Clear(); vel.Clear();
            iterations = 0; vSum = 0;
        }

        public void Restart()
        {
            for (int i = 0; i < pos.Count; i++) { pos[i] = start[i]; vel[i] = Vector3d.Zero; }
            iterations = 0; vSum = 0;
        }

        /// <summary>Each goal point takes the particle whose initial position (current position when byCurrent is
        /// true) lies within tol, else a new particle.</summary>
        public void AssignPIndex(IGoal goal, double tol, bool byCurrent = false)
        {
            if (goal.PPos == null) return;
            var pi = new int[goal.PPos.Length];
            for (int i = 0; i < pi.Length; i++)
            {
                Point3d p = goal.PPos[i];
                int best = -1;
                // bd starts at the squared tolerance, so the match is the nearest particle
                // strictly closer than tol; the d == 0 test lets an exact match count when tol is
                // zero. Example: tol 0.01 admits a particle 0.009 away but not one 0.01 away.
                double bd = tol * tol;
                for (int j = 0; j < start.Count; j++)
                {
                    double d = (byCurrent ? pos[j] : start[j]).DistanceToSquared(p);
                    if (d < bd || d == 0 && best < 0) { best = j; bd = d; }
                }
                // The new particle is appended to start and pos before the goal's later points are
                // checked, so two points of one goal that lie within tol of each other share it.
                if (best < 0) { best = start.Count; AddParticle(p, 1); }
                pi[i] = best;
            }
            goal.PIndex = pi;
        }

        public void Step(List<IGoal> goals, bool parallel, double threshold)
        {
            Advance(Moves(goals, parallel));
        }

        public void SimpleStep(List<IGoal> goals)
        {
            Advance(Moves(goals, false));
        }

        /// <summary>Velocity = damping * velocity + move, then position += velocity; iterations times.</summary>
        public void MomentumStep(List<IGoal> goals, double damping, int iterations)
        {
            for (int it = 0; it < iterations; it++)
            {
                Vector3d[] m = Moves(goals, false);
                // Both vel and the applied move become damping·vel + move, so a damping of 0
                // behaves like SimpleStep. The parameter iterations shadows the field, and Advance
                // still increments the field once per pass.
                for (int i = 0; i < m.Length; i++) m[i] = vel[i] = damping * vel[i] + m[i];
                Advance(m);
            }
        }

        void Advance(Vector3d[] m)
        {
            double s = 0;
            for (int i = 0; i < m.Length; i++) { pos[i] += m[i]; s += m[i].SquareLength; }
            // vSum is the mean squared move over all particles, or 0 when there are none.
            vSum = m.Length > 0 ? s / m.Length : 0;
            iterations++;
        }

        Vector3d[] Moves(List<IGoal> goals, bool parallel)
        {
            // Goals read one copy of the positions, so every move this step is computed from the
            // same positions. With parallel set, the goals share this array and each writes only
            // its own Move and Weighting.
            Point3d[] p = pos.ToArray();
            var active = goals.Where(g => g.PIndex != null).ToList();
            if (parallel) Parallel.For(0, active.Count, i => active[i].Calculate(p));
            else foreach (IGoal g in active) g.Calculate(p);
            var sum = new Vector3d[p.Length];
            var wsum = new Vector3d[p.Length];
            foreach (IGoal g in active)
            {
                Vector3d ax = g.Axes;
                for (int j = 0; j < g.PIndex.Length; j++)
                {
                    double w = g.Weighting[j];
                    if (w == 0) continue;
                    int k = g.PIndex[j];
                    sum[k] += w * g.Move[j];
                    // wsum adds weight times the goal's axis mask, so a goal's weight counts only
                    // on the axes it controls.
                    wsum[k] += w * ax;
                }
            }
            for (int k = 0; k < p.Length; k++)
            {
                Vector3d s = sum[k], w = wsum[k];
                // This is a per-axis weighted average, and an axis with no weight leaves the
                // particle still. Example on X: a goal with weight 1 and move 2 plus an anchor
                // with weight 10 and move 0 give (1·2 + 10·0)/11 ≈ 0.18.
                sum[k] = new Vector3d(w.X > 0 ? s.X / w.X : 0, w.Y > 0 ? s.Y / w.Y : 0, w.Z > 0 ? s.Z / w.Z : 0);
            }
            return sum;
        }

        public List<GH_Point> GetPositionsGH()
        {
            return pos.Select(p => new GH_Point(p)).ToList();
        }

        /// <summary>One entry per goal, in order: its current geometry (null if it has no particles).</summary>
        public List<object> GetOutput(List<IGoal> goals)
        {
            Point3d[] p = pos.ToArray();
            // Entries line up with the goals list by index, so each output can be paired with its
            // goal.
            return goals.Select(g => g.PIndex == null ? null : g.Output(p)).ToList();
        }
    }
}
