/*
 * Declares thirty-five data holder classes, each deriving from SimpleGooImplementation, with
 * public fields and two constructors. None has behaviour of its own: the full constructor assigns
 * each argument to its field, and the empty one leaves default values. By default, points sit at
 * the origin, numbers are zero, flags are false, and lists, meshes, breps and curves are null.
 * Point, vector and plane values are copied in because they are structs. Lists and geometry
 * objects are stored by reference, so later changes to a caller's list show through the holder.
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
    /// <summary>
    /// Holds a list of points with a single segment from Start to End, plus a strength, an upper
    /// cutoff and an offset; PullPts is the caller's own list, not a copy.
    /// </summary>
    class KPointLine : SimpleGooImplementation
    {
        public List<Point3d> PullPts;
        public Point3d Start;
        public Point3d End;
        public double Strength;
        public double UpperCutoff;
        public double Offset;

        public KPointLine() { }

        public KPointLine(List<Point3d> m_PullPts, Point3d m_Start, Point3d m_End, double m_Strength, double m_UpperCutoff, double m_Offset)
        {
            PullPts = m_PullPts;
            Start = m_Start;
            End = m_End;
            Strength = m_Strength;
            UpperCutoff = m_UpperCutoff;
            Offset = m_Offset;
        }
    }

    /// <summary>
    /// Holds four separate points with a strength and a rest angle; the constructor assigns the
    /// points strictly by position, so swapping arguments silently swaps their roles.
    /// </summary>
    class KHinge : SimpleGooImplementation
    {

        public Point3d Point1;
        public Point3d Point2;
        public Point3d Point3;
        public Point3d Point4;
        public double Strength;
        public double RestAngle;


        public KHinge() { }

        public KHinge(Point3d m_Point1, Point3d m_Point2, Point3d m_Point3, Point3d m_Point4, double m_Strength, double m_RestAngle)
        {
            Point1 = m_Point1;
            Point2 = m_Point2;
            Point3 = m_Point3;
            Point4 = m_Point4;
            Strength = m_Strength;
            RestAngle = m_RestAngle;
        }
    }
    /// <summary>
    /// Holds three points, a wind vector, a WindRel flag, a double strength and an integer
    /// WindWaterline.
    /// </summary>
    class KWind : SimpleGooImplementation
    {
        public Point3d Wind1;
        public Point3d Wind2;
        public Point3d Wind3;
        public Vector3d WindVec;
        public bool WindRel;
        public double WindStrength;
        public int WindWaterline;

        public KWind() { }

        public KWind(Point3d m_Wind1, Point3d m_Wind2, Point3d m_Wind3, Vector3d m_WindVec, bool m_WindRel, double m_WindStrength, int m_WindWaterline)
        {
            Wind1 = m_Wind1;
            Wind2 = m_Wind2;
            Wind3 = m_Wind3;
            WindVec = m_WindVec;
            WindRel = m_WindRel;
            WindStrength = m_WindStrength;
            WindWaterline = m_WindWaterline;
        }
    }
    /// <summary>
    /// Holds three points and one density value; the empty constructor leaves all three points at
    /// the origin and the density at zero.
    /// </summary>
    class KHydro : SimpleGooImplementation
    {
        public Point3d Hydro1;
        public Point3d Hydro2;
        public Point3d Hydro3;
        public double HydroDensity;

        public KHydro() { }

        public KHydro(Point3d m_Hydro1, Point3d m_Hydro2, Point3d m_Hydro3, double m_HydroDensity)
        {
            Hydro1 = m_Hydro1;
            Hydro2 = m_Hydro2;
            Hydro3 = m_Hydro3;
            HydroDensity = m_HydroDensity;
        }
    }
    /// <summary>
    /// Pairs a segment from NStart to NEnd with a separate point ShearPt. The exponent is an int
    /// while strength, rest height and cutoff are doubles, so a fractional exponent cannot be
    /// stored.
    /// </summary>
    class KShear : SimpleGooImplementation
    {
        public Point3d NStart;
        public Point3d NEnd;
        public Point3d ShearPt;
        public double ShearStrength;
        public double RestHeight;
        public double ShearCutoff;
        public int ShearExponent;

        public KShear() { }

        public KShear(Point3d m_NStart, Point3d m_NEnd, Point3d m_ShearPt, double m_ShearStrength, double m_RestHeight, double m_ShearCutoff, int m_ShearExponent)
        {
            NStart = m_NStart;
            NEnd = m_NEnd;
            ShearPt = m_ShearPt;
            ShearStrength = m_ShearStrength;
            RestHeight = m_RestHeight;
            ShearCutoff = m_ShearCutoff;
            ShearExponent = m_ShearExponent;
        }
    }
    /// <summary>
    /// Has the same shape as KShear minus the rest height: a segment from VStart to VEnd, a point
    /// VPt, a strength, a cutoff and an integer exponent.
    /// </summary>
    class KVortex : SimpleGooImplementation
    {
        public Point3d VStart;
        public Point3d VEnd;
        public Point3d VPt;
        public double VStrength;
        public double VCutoff;
        public int VExponent;

        public KVortex() { }

        public KVortex(Point3d m_VStart, Point3d m_VEnd, Point3d m_VPt, double m_VStrength, double m_VCutoff, int m_VExponent)
        {
            VStart = m_VStart;
            VEnd = m_VEnd;
            VPt = m_VPt;
            VStrength = m_VStrength;
            VCutoff = m_VCutoff;
            VExponent = m_VExponent;
        }
    }
    /// <summary>
    /// Holds four points and a strength, assigned in argument order to Planar1 through Planar4.
    /// </summary>
    class KPlanar : SimpleGooImplementation
    {
        public Point3d Planar1;
        public Point3d Planar2;
        public Point3d Planar3;
        public Point3d Planar4;
        public double PlanarStrength;

        public KPlanar() { }

        public KPlanar(Point3d m_Planar1, Point3d m_Planar2, Point3d m_Planar3, Point3d m_Planar4, double m_PlanarStrength)
        {
            Planar1 = m_Planar1;
            Planar2 = m_Planar2;
            Planar3 = m_Planar3;
            Planar4 = m_Planar4;
            PlanarStrength = m_PlanarStrength;
        }
    }
    /// <summary>
    /// Holds four points labelled A to D and a strength; KPlanar has the same shape, but the two
    /// are distinct types and one cannot stand in for the other.
    /// </summary>
    class KMirror : SimpleGooImplementation
    {
        public Point3d MirrorA;
        public Point3d MirrorB;
        public Point3d MirrorC;
        public Point3d MirrorD;
        public double MirrorStrength;

        public KMirror() { }

        public KMirror(Point3d m_MirrorA, Point3d m_MirrorB, Point3d m_MirrorC, Point3d m_MirrorD, double m_MirrorStrength)
        {
            MirrorA = m_MirrorA;
            MirrorB = m_MirrorB;
            MirrorC = m_MirrorC;
            MirrorD = m_MirrorD;
            MirrorStrength = m_MirrorStrength;
        }
    }
    /// <summary>
    /// Holds five points numbered from Conic0, one more than KPlanar and KMirror, plus a strength.
    /// </summary>
    class KConic : SimpleGooImplementation
    {
        public Point3d Conic0;
        public Point3d Conic1;
        public Point3d Conic2;
        public Point3d Conic3;
        public Point3d Conic4;
        public double ConicStrength;

        public KConic() { }

        public KConic(Point3d m_Conic0, Point3d m_Conic1, Point3d m_Conic2, Point3d m_Conic3, Point3d m_Conic4, double m_ConicStrength)
        {
            Conic0 = m_Conic0;
            Conic1 = m_Conic1;
            Conic2 = m_Conic2;
            Conic3 = m_Conic3;
            Conic4 = m_Conic4;
            ConicStrength = m_ConicStrength;
        }
    }
    /// <summary>
    /// Holds four segments, each as a start and end point, sharing one strength. The constructor
    /// takes them interleaved: the start and end of segment 1, then segment 2, and so on, nine
    /// arguments in all.
    /// </summary>
    class K4Equalize : SimpleGooImplementation
    {
        public Point3d Eq1Start;
        public Point3d Eq1End;
        public Point3d Eq2Start;
        public Point3d Eq2End;
        public Point3d Eq3Start;
        public Point3d Eq3End;
        public Point3d Eq4Start;
        public Point3d Eq4End;
        public double EqStrength;

        public K4Equalize() { }

        public K4Equalize(Point3d m_Eq1Start, Point3d m_Eq1End, Point3d m_Eq2Start, Point3d m_Eq2End, Point3d m_Eq3Start, Point3d m_Eq3End, Point3d m_Eq4Start, Point3d m_Eq4End, double m_EqStrength)
        {
            Eq1Start = m_Eq1Start;
            Eq1End = m_Eq1End;
            Eq2Start = m_Eq2Start;
            Eq2End = m_Eq2End;
            Eq3Start = m_Eq3Start;
            Eq3End = m_Eq3End;
            Eq4Start = m_Eq4Start;
            Eq4End = m_Eq4End;
            EqStrength = m_EqStrength;
        }
    }
    /// <summary>
    /// Holds a centre point with its neighbour list, a strength, an InvNcount value and an integer
    /// Weighting. InvNcount is passed in rather than derived from Neighbours, so nothing here keeps
    /// the two in step if the list changes.
    /// </summary>
    class KLapSmooth : SimpleGooImplementation
    {
        public List<Point3d> Neighbours;
        public Point3d Center;
        public double LStrength;
        public double InvNcount;
        public int Weighting;

        public KLapSmooth() { }

        public KLapSmooth(List<Point3d> m_Neighbours, Point3d m_Center, double m_LStrength, double m_InvNcount, int m_weighting)
        {
            Neighbours = m_Neighbours;
            Center = m_Center;
            LStrength = m_LStrength;
            InvNcount = m_InvNcount;
            Weighting = m_weighting;
        }
    }
    /// <summary>
    /// Has exactly the fields of KLapSmooth, with the strength named FStrength; the two remain
    /// distinct types.
    /// </summary>
    class KFair : SimpleGooImplementation
    {
        public List<Point3d> Neighbours;
        public Point3d Center;
        public double FStrength;
        public double InvNcount;
        public int Weighting;

        public KFair() { }
        public KFair(List<Point3d> m_Neighbours, Point3d m_Center, double m_FStrength, double m_InvNcount, int m_weighting)
        {
            Neighbours = m_Neighbours;
            Center = m_Center;
            FStrength = m_FStrength;
            InvNcount = m_InvNcount;
            Weighting = m_weighting;
        }

    }
    /// <summary>
    /// Holds a list of charge points, one SurfacePt, a threshold and a strength; Charges is kept by
    /// reference.
    /// </summary>
    class KLevelSet : SimpleGooImplementation
    {
        public List<Point3d> Charges;
        public Point3d SurfacePt;
        public double Threshold;
        public double Strength;
        public KLevelSet() { }

        public KLevelSet(List<Point3d> m_Charges, Point3d m_SurfacePt, double m_Threshold, double m_Strength)
        {
            Charges = m_Charges;
            SurfacePt = m_SurfacePt;
            Threshold = m_Threshold;
            Strength = m_Strength;

        }
    }
    /// <summary>
    /// Holds a centre point, its neighbour points, an int list Geo, a strength and a Spacing flag.
    /// Nothing ties the length of Geo to Neighbours, and Centre is spelled differently from Center
    /// in KLapSmooth, KFair and KDevelop.
    /// </summary>
    class KGString : SimpleGooImplementation
    {
        public Point3d Centre;
        public List<Point3d> Neighbours;
        public List<int> Geo;
        public double Strength;
        public bool Spacing;

        public KGString() { }

        public KGString(Point3d m_Centre, List<Point3d> m_Neighbours, List<int> m_Geo, double m_Strength, bool m_Spacing)
        {
            Centre = m_Centre;
            Neighbours = m_Neighbours;
            Geo = m_Geo;
            Strength = m_Strength;
            Spacing = m_Spacing;
        }
    }
    /// <summary>
    /// Holds three points, P0 to P2, with two separate stress values, WarpStress and WeftStress.
    /// </summary>
    class KSoap : SimpleGooImplementation
    {
        public Point3d P0;
        public Point3d P1;
        public Point3d P2;
        public double WarpStress;
        public double WeftStress;

        public KSoap() { }

        public KSoap(Point3d m_P0, Point3d m_P1, Point3d m_P2, double m_WarpStress, double m_WeftStress)
        {
            P0 = m_P0;
            P1 = m_P1;
            P2 = m_P2;
            WarpStress = m_WarpStress;
            WeftStress = m_WeftStress;
        }
    }
    /// <summary>
    /// Holds the same three points as KSoap, but with a single weight and a Cotan flag.
    /// </summary>
    class KTriWeight : SimpleGooImplementation
    {
        public Point3d P0;
        public Point3d P1;
        public Point3d P2;
        public double Weight;
        public bool Cotan;

        public KTriWeight() { }

        public KTriWeight(Point3d m_P0, Point3d m_P1, Point3d m_P2, double m_Weight, bool m_Cotan)
        {
            P0 = m_P0;
            P1 = m_P1;
            P2 = m_P2;
            Weight = m_Weight;
            Cotan = m_Cotan;
        }
    }
    /// <summary>
    /// Holds two parallel lists of start and end points with one strength; nothing here checks that
    /// the two lists have the same length.
    /// </summary>
    class KEqualizeN : SimpleGooImplementation
    {
        public List<Point3d> EqNStarts;
        public List<Point3d> EqNEnds;
        public double EqNStrength;

        public KEqualizeN() { }

        public KEqualizeN(List<Point3d> m_EqNStarts, List<Point3d> m_EqNEnds, double m_EqNStrength)
        {
            EqNStarts = m_EqNStarts;
            EqNEnds = m_EqNEnds;
            EqNStrength = m_EqNStrength;
        }
    }
    /// <summary>
    /// Holds three lists, EqAStart, EqAJoint and EqAFinal, with one strength; all three are stored
    /// as given, with no length check.
    /// </summary>
    class KEqualizeAngles : SimpleGooImplementation
    {
        public List<Point3d> EqAStart;
        public List<Point3d> EqAJoint;
        public List<Point3d> EqAFinal;
        public double EqAStrength;

        public KEqualizeAngles() { }

        public KEqualizeAngles(List<Point3d> m_EqAStart, List<Point3d> m_EqAJoint, List<Point3d> m_EqAFinal, double m_EqAStrength)
        {
            EqAStart = m_EqAStart;
            EqAJoint = m_EqAJoint;
            EqAFinal = m_EqAFinal;
            EqAStrength = m_EqAStrength;
        }
    }
    /// <summary>
    /// Holds a Brep target with a list of points and a strength; both the Brep and the list are
    /// references shared with the caller.
    /// </summary>
    class KPullToSurf : SimpleGooImplementation
    {
        public Brep TargetSurf;
        public List<Point3d> Pullpoints;
        public double PullStrength;

        public KPullToSurf() { }

        public KPullToSurf(Brep m_TargetSurf, List<Point3d> m_Pullpoints, double m_PullStrength)
        {
            TargetSurf = m_TargetSurf;
            Pullpoints = m_Pullpoints;
            PullStrength = m_PullStrength;
        }
    }
    /// <summary>
    /// Matches KPullToSurf but with a Mesh target in place of the Brep.
    /// </summary>
    class KPullToMesh : SimpleGooImplementation
    {
        public Mesh TargetMesh;
        public List<Point3d> Pullpoints;
        public double PullStrength;

        public KPullToMesh() { }

        public KPullToMesh(Mesh m_TargetMesh, List<Point3d> m_Pullpoints, double m_PullStrength)
        {
            TargetMesh = m_TargetMesh;
            Pullpoints = m_Pullpoints;
            PullStrength = m_PullStrength;
        }
    }
    /// <summary>
    /// Holds a Brep with a list of points and a hardness value.
    /// </summary>
    class KCollideSurf : SimpleGooImplementation
    {
        public Brep SolidSurf;
        public List<Point3d> Collidepoints;
        public double SurfHardness;

        public KCollideSurf() { }

        public KCollideSurf(Brep m_SolidSurf, List<Point3d> m_Collidepoints, double m_SurfHardness)
        {
            SolidSurf = m_SolidSurf;
            Collidepoints = m_Collidepoints;
            SurfHardness = m_SurfHardness;
        }
    }
    /// <summary>
    /// Works like KCollideSurf but with a Mesh, and adds a MeshTraction value next to the hardness.
    /// </summary>
    class KCollideMesh : SimpleGooImplementation
    {
        public Mesh SolidMesh;
        public List<Point3d> Collidepoints;
        public double MeshHardness;
        public double MeshTraction;

        public KCollideMesh() { }

        public KCollideMesh(Mesh m_SolidMesh, List<Point3d> m_Collidepoints, double m_MeshHardness, double m_MeshTraction)
        {
            SolidMesh = m_SolidMesh;
            Collidepoints = m_Collidepoints;
            MeshHardness = m_MeshHardness;
            MeshTraction = m_MeshTraction;
        }
    }
    /// <summary>
    /// Holds two segments, L1 and L2, each running from EndA to EndB, with a strength, upper and
    /// lower cutoffs, an offset and an integer exponent. The nine constructor arguments follow
    /// field order.
    /// </summary>
    class KLineLine : SimpleGooImplementation
    {
        public Point3d L1_EndA;
        public Point3d L1_EndB;
        public Point3d L2_EndA;
        public Point3d L2_EndB;
        public double Strength;
        public double UpperCutoff;
        public double LowerCutoff;
        public double Offset;
        public int Exponent;

        public KLineLine() { }

        public KLineLine(Point3d m_L1_EndA, Point3d m_L1_EndB, Point3d m_L2_EndA, Point3d m_L2_EndB, double m_Strength, double m_UpperCutoff, double m_LowerCutoff, double m_Offset, int m_Exponent)
        {
            L1_EndA = m_L1_EndA;
            L1_EndB = m_L1_EndB;
            L2_EndA = m_L2_EndA;
            L2_EndB = m_L2_EndB;
            Strength = m_Strength;
            UpperCutoff = m_UpperCutoff;
            LowerCutoff = m_LowerCutoff;
            Offset = m_Offset;
            Exponent = m_Exponent;

        }
    }
    /// <summary>
    /// Holds one Mesh, kept by reference, and a strength.
    /// </summary>
    class KReMesh : SimpleGooImplementation
    {
        public Mesh ReMeshMesh;
        public double ReMeshStrength;

        public KReMesh() { }

        public KReMesh(Mesh m_ReMeshMesh, double m_ReMeshStrength)
        {
            ReMeshMesh = m_ReMeshMesh;
            ReMeshStrength = m_ReMeshStrength;
        }
    }
    /// <summary>
    /// Holds a Curve with the PullCurvePoints list and a strength; the curve and the list are
    /// stored by reference.
    /// </summary>
    class KPullCurve : SimpleGooImplementation
    {
        public Curve PullCurve;
        public List<Point3d> PullCurvePoints;
        public double PullCStrength;

        public KPullCurve() { }
        public KPullCurve(Curve m_PullCurve, List<Point3d> m_PullCurvePoints, double m_PullCStrength)
        {
            PullCurve = m_PullCurve;
            PullCurvePoints = m_PullCurvePoints;
            PullCStrength = m_PullCStrength;

        }
    }
    /// <summary>
    /// Holds only a line from ThrustLineStart to ThrustLineEnd and a strength, with no point list.
    /// </summary>
    class KRocket : SimpleGooImplementation
    {
        public Point3d ThrustLineStart;
        public Point3d ThrustLineEnd;
        public double ThrustStrength;

        public KRocket() { }

        public KRocket(Point3d m_ThrustLineStart, Point3d m_ThrustLineEnd, double m_ThrustStrength)
        {
            ThrustLineStart = m_ThrustLineStart;
            ThrustLineEnd = m_ThrustLineEnd;
            ThrustStrength = m_ThrustStrength;
        }
    }
    /// <summary>
    /// Holds a single position with a mass and an initial velocity vector.
    /// </summary>
    class KPointParticle : SimpleGooImplementation
    {
        public Point3d Position;
        public double Mass;
        public Vector3d InitialVelocity;

        public KPointParticle() { }

        public KPointParticle(Point3d m_Position, double m_Mass, Vector3d m_InitialVelocity)
        {
            Position = m_Position;
            Mass = m_Mass;
            InitialVelocity = m_InitialVelocity;
        }
    }
    /// <summary>
    /// Holds parallel Starts and Ends lists with one strength, the same shape as KEqualizeN under
    /// other names.
    /// </summary>
    class KStressAlign : SimpleGooImplementation
    {
        public List<Point3d> Starts;
        public List<Point3d> Ends;
        public double Strength;

        public KStressAlign() { }

        public KStressAlign(List<Point3d> m_Starts, List<Point3d> m_Ends, double m_Strength)
        {
            Starts = m_Starts;
            Ends = m_Ends;
            Strength = m_Strength;
        }
    }
    /// <summary>
    /// Holds four corner points, V0 to V3, with a Young value and a Poiss value.
    /// </summary>
    class KTet : SimpleGooImplementation
    {
        public Point3d V0;
        public Point3d V1;
        public Point3d V2;
        public Point3d V3;
        public double Young;
        public double Poiss;

        public KTet() { }

        public KTet(Point3d m_V0, Point3d m_V1, Point3d m_V2, Point3d m_V3, double m_Young, double m_Poiss)
        {
            V0 = m_V0;
            V1 = m_V1;
            V2 = m_V2;
            V3 = m_V3;
            Young = m_Young;
            Poiss = m_Poiss;
        }
    }
    /// <summary>
    /// Has the fields of KTet minus V3: three points with the same two values.
    /// </summary>
    class KTri : SimpleGooImplementation
    {
        public Point3d V0;
        public Point3d V1;
        public Point3d V2;
        public double Young;
        public double Poiss;

        public KTri() { }

        public KTri(Point3d m_V0, Point3d m_V1, Point3d m_V2, double m_Young, double m_Poiss)
        {
            V0 = m_V0;
            V1 = m_V1;
            V2 = m_V2;
            Young = m_Young;
            Poiss = m_Poiss;
        }
    }
    /// <summary>
    /// Holds only a vertex list and a strength.
    /// </summary>
    class KCurveFair : SimpleGooImplementation
    {
        public List<Point3d> Vertices;
        public double Strength;

        public KCurveFair() { }

        public KCurveFair(List<Point3d> m_Vertices, double m_Strength)
        {
            Vertices = m_Vertices;
            Strength = m_Strength;
        }
    }
    /// <summary>
    /// Holds a Plane frame, an Inertia vector, a vertex list, a stiffness and a mass; the Plane and
    /// Vector3d are copied, while the list is shared.
    /// </summary>
    class KRigidBody : SimpleGooImplementation
    {
        public Plane BodyFrame;
        public Vector3d Inertia;
        public List<Point3d> Verts;
        public double Stiffness;
        public double Mass;

        public KRigidBody() { }

        public KRigidBody(Plane m_BodyFrame, Vector3d m_Inertia, List<Point3d> m_Verts, double m_Stiffness, double m_Mass)
        {
            BodyFrame = m_BodyFrame;
            Inertia = m_Inertia;
            Verts = m_Verts;
            Stiffness = m_Stiffness;
            Mass = m_Mass;
        }
    }
    /// <summary>
    /// Holds a position with one flag for each of the X, Y and Z axes; the empty constructor leaves
    /// all three flags false.
    /// </summary>
    class KAnchorXYZ : SimpleGooImplementation
    {
        public Point3d Position;
        public bool XFix;
        public bool YFix;
        public bool ZFix;

        public KAnchorXYZ() { }

        public KAnchorXYZ(Point3d m_Position, bool m_XFix, bool m_YFix, bool m_ZFix)
        {
            Position = m_Position;
            XFix = m_XFix;
            YFix = m_YFix;
            ZFix = m_ZFix;
        }
    }
    /// <summary>
    /// Holds a list of centres that share a single radius.
    /// </summary>
    class KSphereCollide : SimpleGooImplementation
    {
        public List<Point3d> Centers;
        public double Radius;

        public KSphereCollide() { }

        public KSphereCollide(List<Point3d> m_Centers, double m_Radius)
        {
            Centers = m_Centers;
            Radius = m_Radius;
        }
    }
    /// <summary>
    /// The largest holder, covering two boxes, A and B, each given by two points. It also holds the
    /// values AX to BZ, a volume for each box, and Strength, VolumePreserve and DimPreserve.
    /// </summary>
    class KBoxCollide : SimpleGooImplementation
    {
        public Point3d A1;
        public Point3d A2;
        public Point3d B1;
        public Point3d B2;
        public double Strength;
        public double VolumePreserve;
        public double A_Volume;
        public double B_Volume;
        public double AX;
        public double AY;
        public double AZ;
        public double BX;
        public double BY;
        public double BZ;
        public double DimPreserve;

        public KBoxCollide() { }

        /// <summary>
        /// Argument order differs from field order: A_Volume and B_Volume come after BZ, just
        /// before DimPreserve, so positional calls must follow this signature and not the field
        /// list.
        /// </summary>
        public KBoxCollide(Point3d m_A1, Point3d m_A2, Point3d m_B1, Point3d m_B2, double m_Strength, double m_VolumePreserve, double m_AX, double m_AY, double m_AZ, double m_BX, double m_BY, double m_BZ, double m_A_Volume, double m_B_Volume, double m_DimPreserve)
        {
            A1 = m_A1;
            A2 = m_A2;
            B1 = m_B1;
            B2 = m_B2;
            Strength = m_Strength;
            VolumePreserve = m_VolumePreserve;
            AX = m_AX;
            AY = m_AY;
            AZ = m_AZ;
            BX = m_BX;
            BY = m_BY;
            BZ = m_BZ;
            A_Volume = m_A_Volume;
            B_Volume = m_B_Volume;
            DimPreserve = m_DimPreserve;
        }
    }
}
