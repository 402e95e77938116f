/*
 * Wraps a force, given as a start point and a vector, so that Grasshopper can carry it as
 * geometry: it can be previewed as an arrow, transformed, morphed, and saved to or read from
 * documents. The line from the start point along the vector is used for bounds, preview, morphing
 * and script access. Duplicate builds a new instance, while Transform and Morph change this
 * instance in place and return it.
 */
using System;
using System.Drawing;
using System.Windows.Forms;

using GH_IO;
using Rhino;
using Rhino.Geometry;
using Rhino.DocObjects;
using Grasshopper;
using Grasshopper.Kernel;
using Grasshopper.Kernel.Types;
using Grasshopper.Kernel.Special;
using Grasshopper.GUI;
using Grasshopper.GUI.Canvas;
using Grasshopper.GUI.Gradient;

namespace Kangaroo.NodeClass
{
    class KUForce:IGH_GeometricGoo, IGH_PreviewData, GH_ISerializable
    {
        /// <summary>
        /// The point where the force arrow starts; the vector gives the arrow's direction and
        /// length.
        /// </summary>
        public Rhino.Geometry.Point3d UForceStart;
        public Rhino.Geometry.Vector3d UForceVector;

        public KUForce() { }
        public KUForce(Rhino.Geometry.Point3d m_UForceStart, Rhino.Geometry.Vector3d m_UForceVector) 
        {
            this.UForceStart = m_UForceStart;
            this.UForceVector = m_UForceVector;
        }

        //IGH_Goo
        public IGH_Goo Duplicate()
        {
            return DuplicateGeometry();
        }
        //IGH_GeometricGoo
        public IGH_GeometricGoo DuplicateGeometry()
        {
            return new KUForce(this.UForceStart, this.UForceVector);
        }
        public bool IsValid
        {
            // Valid only when both the point and the vector are valid.
            get 
            {
                if (!this.UForceStart.IsValid) return false;
                if (!this.UForceVector.IsValid) return false;
                return true;
            }
        }
        public string IsValidWhyNot
        {
            // Returns an empty string when both parts are valid. The point is checked first, so at
            // most one message is reported.
            get
            {
                string text = string.Empty;
                if (!this.UForceStart.IsValid)
                {
                    return "Anchor point is invalid";
                }
                if (!this.UForceVector.IsValid)
                {
                    return "Direction is invalid";
                }
                return text;
            }
        }
        public string TypeDescription
        {
            get { return "A Kangaroo force for applying blah blah"; }
        }
        public string TypeName
        {
            get { return "Unary force"; }
        }
        public BoundingBox Boundingbox
        {
            get 
            {

                // A line built from a point and a vector ends at start + vector, so the box spans
                // both ends of the arrow.
                return new Line(this.UForceStart, this.UForceVector).BoundingBox;
            }
        }
        public BoundingBox GetBoundingBox(Transform xform)
        {
            // The line is a local copy, so transforming it for the box leaves this force
            // unchanged.
            Line l = new Line(this.UForceStart, this.UForceVector);
            l.Transform(xform);
            return l.BoundingBox;
        }
        public BoundingBox ClippingBox
        {
            get { return Boundingbox;}
        }
        public void DrawViewportWires(GH_PreviewWireArgs args)
        {
            Line l = new Line(UForceStart, UForceVector);
            args.Pipeline.DrawArrow(l, args.Color );
        }

        public void DrawViewportMeshes(GH_PreviewMeshArgs args)
        {
        }
        /// <summary>
        /// Mutates and returns this instance; callers that need the original must call Duplicate
        /// first.
        /// </summary>
        public IGH_GeometricGoo Transform(Transform xform)
        {
            this.UForceStart.Transform(xform);
            this.UForceVector.Transform(xform);
            return this;
        }
        public IGH_GeometricGoo Morph(SpaceMorph xmorph)
        {
            // The line becomes a NURBS curve so the morph can bend it. Only the curve's end points
            // are kept, so the new vector is the chord of the morphed curve. Example: start
            // (0,0,0) and vector (1,0,0), with the end morphed to (0,2,0) and the start fixed,
            // give vector (0,2,0).
            Line line = new Line(this.UForceStart, this.UForceVector);
            Curve crv = line.ToNurbsCurve();
            xmorph.Morph(crv);
            this.UForceStart = crv.PointAtStart;
            this.UForceVector = (crv.PointAtEnd - crv.PointAtStart);
            return this;
        }
        /// <summary>
        /// No document object is referenced, and assigned values are discarded.
        /// </summary>
        public Guid ReferenceID
        {
            get { return Guid.Empty; }
            set {}
        }
        public void ClearCaches() {}
        public bool IsGeometryLoaded
        {
            get { return true; }
        }
        public bool IsReferencedGeometry
        {
            get { return false; }
        }
        public bool LoadGeometry(RhinoDoc doc)
        {
            return true;
        }
        public bool LoadGeometry()
        {
            return true;
        }
        //GH_ISerializable
        public bool Read(GH_IO.Serialization.GH_IReader reader)
        {
            // The vector is stored as a Point3D record under the key UForceVector, as Write does;
            // the keys in the two methods must stay the same.
            GH_IO.Types.GH_Point3D t1 = reader.GetPoint3D("UForceStart");
            GH_IO.Types.GH_Point3D t2 = reader.GetPoint3D("UForceVector");
            this.UForceStart = new Point3d(t1.x, t1.y, t1.z);
            this.UForceVector = new Vector3d(t2.x, t2.y, t2.z);
            return true;
        }

        public bool Write(GH_IO.Serialization.GH_IWriter writer)
        {
            writer.SetPoint3D("UForceStart", new GH_IO.Types.GH_Point3D(UForceStart.X,UForceStart.Y ,UForceStart.Z));
            writer.SetPoint3D("UForceVector", new GH_IO.Types.GH_Point3D(UForceVector.X, UForceVector.Y, UForceVector.Z));
            return true;
        }

        /// <summary>
        /// No conversion from or to other types is offered, and CastTo always yields the default of
        /// T.
        /// </summary>
        public bool CastFrom(object source)
        {
            return false;
        }

        public bool CastTo<T>(out T target)
        {
            target = default(T);
            return false;
        }
        /// <summary>
        /// Scripts receive the force as a Line from the start point along the vector.
        /// </summary>
        public object ScriptVariable()
        {
            return new Line(this.UForceStart, this.UForceVector);
        }
        public IGH_GooProxy EmitProxy()
        {
            return null;
        }

    }
}
