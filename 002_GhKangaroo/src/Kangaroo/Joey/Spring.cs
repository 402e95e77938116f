/*
 * Moves two particles along their connecting line toward RestLength, giving each half the length
 * error scaled by Stiffness, with weight Stiffness. For example, rest 1, length 3 and stiffness 2
 * add a move of 2 toward the other end and a weight of 2.
 */
using System.Collections.Generic;

using Rhino.Geometry;

namespace Kangaroo.Joey
{
    public class Spring : Constraint
    {
        public int Start, End;

        public double RestLength;

        public double Stiffness;

        public Spring(int S, int E, double L, double K)
        {
            Start = S;
            End = E;
            RestLength = L;
            Stiffness = K;
        }

        void Constraint.Apply(ref List<Particle> P)
        {
            Vector3d delta = P[End].Position - P[Start].Position;
            double offset = delta.Length - RestLength;
            delta.Unitize();

            P[Start].MoveSum += 0.5 * offset * Stiffness * delta;
            P[End].MoveSum -= 0.5 * offset * Stiffness * delta;

            P[Start].WeightSum += Stiffness;
            P[End].WeightSum += Stiffness;
        }

    }
}
