/*
 * Holds a centre point, its list of neighbour points and a strength for one KDevelop item. The
 * full constructor keeps the given list reference; the empty one leaves it null.
 */
using System.Collections.Generic;

using Grasshopper.Kernel;
using Grasshopper.Kernel.Types;
using Grasshopper.GUI.Canvas;
using Grasshopper.GUI;

using Kangaroo;

using Rhino.Display;
using Rhino.DocObjects;
using Rhino.Geometry;
    
namespace Kangaroo.NodeClass
{
    class KDevelop : SimpleGooImplementation
    {
        public List<Point3d> Neighbours;
        public Point3d Center;
        public double DStrength;

        public KDevelop() { }

        public KDevelop(List<Point3d> m_Neighbours, Point3d m_Center, double m_DStrength)
        {
            Neighbours = m_Neighbours;
            Center = m_Center;
            DStrength = m_DStrength;

        }
    }
}
