/*
 * Adds a constant Force to one particle's move sum with weight 1, so it is averaged against the
 * particle's other constraint moves.
 */
using System.Collections.Generic;

using Rhino.Geometry;

namespace Kangaroo.Joey
{
    public class Unary : Constraint
    {
        public int Point;

        public Vector3d Force;

        public Unary(int P, Vector3d F)
        {
            Force = F;
            Point = P;
        }

        void Constraint.Apply(ref List<Particle> P)
        {
            P[Point].MoveSum += Force;
            P[Point].WeightSum += 1;
        }

    }
}
