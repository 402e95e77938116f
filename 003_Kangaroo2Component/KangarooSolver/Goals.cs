/*
 * Defines concrete goals for the particle solver. Each takes its starting points in PPos and, once
 * PhysicalSystem has filled PIndex, each Calculate call reads the current positions through Start,
 * which also clears Move and Weighting. It then writes the move each point would need and one
 * shared weight, so a goal that returns before SetWeights has no effect that step. LinePairGoal
 * holds the rotation shared by Angle, AngleMultiple and ClampAngle, which differ only in the
 * target angle they pick. CoLinear and Bomb keep state between calls, and ClampLength exposes its
 * limits as public fields.
 */
using System;
using System.Collections.Generic;
using Rhino.Geometry;

namespace KangarooSolver.Goals
{
    /// <summary>Holds a particle's world coordinate on the chosen axes; the other axes stay free.</summary>
    public class AnchorXYZ : GoalObject
    {
        readonly Point3d target;
        readonly bool x, y, z;
        readonly double strength;

        public AnchorXYZ(Point3d p, bool x, bool y, bool z, double strength)
        {
            PPos = new[] { p };
            target = p; this.x = x; this.y = y; this.z = z; this.strength = strength;
        }

        /// <summary>
        /// Unchosen axes give 0 here, so PhysicalSystem leaves this goal's weight out of the
        /// average on those axes and other goals alone decide the motion there.
        /// </summary>
        public override Vector3d Axes { get { return new Vector3d(x ? 1 : 0, y ? 1 : 0, z ? 1 : 0); } }

        public override void Calculate(Point3d[] positions)
        {
            Point3d c = Start(positions)[0];
            // Free axes get a zero move, and their weight is not counted either, so the anchor
            // neither pulls nor drags them. Example: target (0,0,0), particle at (1,2,3), with x
            // and z chosen, gives move (-1,0,-3).
            Move[0] = new Vector3d(x ? target.X - c.X : 0, y ? target.Y - c.Y : 0, z ? target.Z - c.Z : 0);
            SetWeights(strength);
        }

        public override object Output(Point3d[] positions) { return Points(positions)[0]; }
    }

    /// <summary>Two lines (4 particles) rotated about their midpoints, in their common plane, towards a target angle.</summary>
    public abstract class LinePairGoal : GoalObject
    {
        readonly double strength;

        protected LinePairGoal(Line a, Line b, double strength)
        {
            // Points 0 and 1 are line a and points 2 and 3 are line b; Turn relies on each line's
            // two ends being adjacent in this order.
            PPos = new[] { a.From, a.To, b.From, b.To };
            this.strength = strength;
        }

        /// <summary>Angle wanted for the current angle; NaN when the goal is satisfied as it is.</summary>
        protected abstract double Target(double angle);

        public override void Calculate(Point3d[] positions)
        {
            Point3d[] p = Start(positions);
            Vector3d a = p[1] - p[0], b = p[3] - p[2];
            // A zero-length or invalid line returns with the weights Start zeroed, so the goal
            // does nothing this step; the same holds when Target returns NaN below.
            if (!a.IsValid || !b.IsValid || a.IsZero || b.IsZero) return;
            double angle = Vector3d.VectorAngle(a, b);
            double t = Target(angle);
            if (double.IsNaN(t)) return;
            Vector3d n = Vector3d.CrossProduct(a, b);
            // The rotation axis is the normal of the lines' common plane. For parallel or opposite
            // lines the cross product is zero, so any vector perpendicular to a serves; if that
            // also fails, the goal gives up.
            if (!n.Unitize()) { n.PerpendicularTo(a); if (!n.Unitize()) return; }
            // Each line turns by half the gap in opposite senses about n: a by -d and b by +d,
            // which opens the angle by the full gap. Example: angle 60°, target 90° gives d = 15°,
            // so the angle becomes 60 + 2·15 = 90°.
            double d = 0.5 * (t - angle);
            Turn(p, 0, -d, n);
            Turn(p, 2, d, n);
            SetWeights(strength);
        }

        void Turn(Point3d[] p, int i, double angle, Vector3d n)
        {
            Point3d m = 0.5 * (p[i] + p[i + 1]);
            Vector3d h = 0.5 * (p[i + 1] - p[i]);
            // Rodrigues' formula rotates the half-vector h about the unit axis n (n * h is the dot
            // product here). Putting the ends at m ± r keeps each line's midpoint and length, and
            // Move holds the displacement of each end.
            Vector3d r = h * Math.Cos(angle) + Vector3d.CrossProduct(n, h) * Math.Sin(angle) + n * (n * h) * (1 - Math.Cos(angle));
            Move[i] = (m - r) - p[i];
            Move[i + 1] = (m + r) - p[i + 1];
        }

        public override object Output(Point3d[] positions)
        {
            Point3d[] p = Points(positions);
            return new[] { new Line(p[0], p[1]), new Line(p[2], p[3]) };
        }
    }

    public class Angle : LinePairGoal
    {
        readonly double rest;
        public Angle(Line a, Line b, double restAngle, double strength) : base(a, b, strength) { rest = restAngle; }
        protected override double Target(double angle) { return rest; }
    }

    /// <summary>Snaps the angle to the nearest whole multiple of the factor (within 0..pi).</summary>
    public class AngleMultiple : LinePairGoal
    {
        readonly double factor;
        public AngleMultiple(Line a, Line b, double factor, double strength) : base(a, b, strength) { this.factor = factor; }

        protected override double Target(double angle)
        {
            // A factor that is zero, negative or NaN gives no target, so the goal is inactive.
            if (!(factor > 0)) return double.NaN;
            double t = Math.Round(angle / factor) * factor;
            // Rounding can overshoot pi, and then the target steps back by one factor. Example:
            // factor 100°, angle 160° rounds to 200°, which is above 180°, so the target becomes
            // 100°.
            return t > Math.PI + 1e-12 ? t - factor : t;
        }
    }

    /// <summary>Brings the angle to the nearest limit when it is outside [lower, upper].</summary>
    public class ClampAngle : LinePairGoal
    {
        readonly double upper, lower;
        public ClampAngle(Line a, Line b, double upper, double lower, double strength) : base(a, b, strength) { this.upper = upper; this.lower = lower; }
        /// <summary>
        /// The constructor takes upper before lower. Inside [lower, upper] the NaN leaves the goal
        /// inactive, so it only pulls an angle that lies outside back to the nearer limit.
        /// </summary>
        protected override double Target(double angle) { return angle > upper ? upper : angle < lower ? lower : double.NaN; }
    }

    /// <summary>Keeps the distance between two particles within [Lower, Upper]; the limits and Stiffness are read at each step.</summary>
    public class ClampLength : GoalObject
    {
        public double Upper, Lower, Stiffness;

        public ClampLength(Point3d a, Point3d b, double upper, double lower, double strength)
        {
            PPos = new[] { a, b };
            Upper = upper; Lower = lower; Stiffness = strength;
        }

        public override void Calculate(Point3d[] positions)
        {
            Point3d[] p = Start(positions);
            Vector3d d = p[1] - p[0];
            double len = d.Length;
            double t = len > Upper ? Upper : len < Lower ? Lower : double.NaN;
            // Coincident points have no direction, so Unitize fails and nothing moves; len was
            // read before d is unitized in place.
            if (double.IsNaN(t) || !d.Unitize()) return;
            // Each end moves half the excess along the line. Example: length 5 and Upper 2 give
            // 0.5·(5−2) = 1.5, so each point moves 1.5 toward the other, leaving length 2.
            Move[0] = d * (0.5 * (len - t));
            Move[1] = -Move[0];
            SetWeights(Stiffness);
        }

        public override object Output(Point3d[] positions)
        {
            Point3d[] p = Points(positions);
            return new Line(p[0], p[1]);
        }
    }

    /// <summary>Pulls all points onto their best-fit line (centroid and principal direction).</summary>
    public class CoLinear : GoalObject
    {
        readonly double strength;
        /// <summary>
        /// axis persists between calls as the starting guess for the next power iteration, so each
        /// step starts from the direction found the step before.
        /// </summary>
        Vector3d axis;

        public CoLinear(List<Point3d> points, double strength)
        {
            PPos = points.ToArray();
            this.strength = strength;
        }

        public override void Calculate(Point3d[] positions)
        {
            Point3d[] p = Start(positions);
            int n = p.Length;
            // Fewer than three points always lie on a line; returning keeps the zeroed weights.
            if (n < 3) return;
            Point3d c = Point3d.Origin;
            foreach (Point3d q in p) c += q;
            c /= n;
            // m is the 3x3 scatter matrix of the points about the centroid c; its dominant
            // eigenvector is the direction of the best-fit line.
            var m = new double[3, 3];
            foreach (Point3d q in p)
            {
                Vector3d v = q - c;
                for (int i = 0; i < 3; i++) for (int j = 0; j < 3; j++) m[i, j] += v[i] * v[j];
            }
            if (axis.IsZero) axis = p[n - 1] - p[0];
            if (axis.IsZero) axis = Vector3d.XAxis;
            // Fifty rounds of power iteration multiply axis by m and renormalise each time. If m
            // times axis is zero, for example with all points at the centroid, the goal returns
            // with no effect.
            for (int k = 0; k < 50; k++)
            {
                var a = new Vector3d();
                for (int i = 0; i < 3; i++) a[i] = m[i, 0] * axis.X + m[i, 1] * axis.Y + m[i, 2] * axis.Z;
                if (!a.Unitize()) return;
                axis = a;
            }
            // Each point moves to its orthogonal projection on the line through c along axis.
            for (int i = 0; i < n; i++) Move[i] = c + axis * ((p[i] - c) * axis) - p[i];
            SetWeights(strength);
        }
    }

    /// <summary>Brings two particles together at their midpoint.</summary>
    public class Coincident : GoalObject
    {
        readonly double strength;

        public Coincident(Point3d p0, Point3d p1, double strength)
        {
            PPos = new[] { p0, p1 };
            this.strength = strength;
        }

        public override void Calculate(Point3d[] positions)
        {
            Point3d[] p = Start(positions);
            // Each particle moves half the gap, so this goal alone would join them in one step.
            Point3d mid = 0.5 * (p[0] + p[1]);
            Move[0] = mid - p[0];
            Move[1] = mid - p[1];
            SetWeights(strength);
        }
    }

    /// <summary>Counts its own steps; at the detonation step it pushes its points away from the centre by Strength.</summary>
    public class Bomb : GoalObject
    {
        readonly Point3d centre;
        readonly int detonation;
        readonly double strength;
        /// <summary>
        /// count is goal state that grows by one on every Calculate call. PhysicalSystem.Restart
        /// resets only particles, so it does not bring count back to zero.
        /// </summary>
        int count;

        public Bomb(Point3d centre, List<Point3d> points, int detonationIteration, double strength)
        {
            PPos = points.ToArray();
            this.centre = centre; detonation = detonationIteration; this.strength = strength;
        }

        public override void Calculate(Point3d[] positions)
        {
            Point3d[] p = Start(positions);
            // The goal acts only on the call where count equals detonation, counting from 1, so a
            // detonation of zero or less never fires. On every other call the weights stay zero.
            if (++count != detonation) return;
            for (int i = 0; i < p.Length; i++)
            {
                Vector3d d = p[i] - centre;
                // A point exactly at the centre has no direction, so it gets no move, yet
                // SetWeights below still gives it the weight strength.
                if (d.Unitize()) Move[i] = d * strength;
            }
            SetWeights(strength);
        }
    }
}
