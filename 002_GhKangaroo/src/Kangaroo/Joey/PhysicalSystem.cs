/*
 * Keeps the particles and the index-based constraints acting on them, and advances them with Step.
 * Each step runs ten inner iterations, in which constraints add weighted moves to particles. Each
 * particle's next velocity is the weighted average of those moves and its previous velocity, and
 * the final velocity is damped and applied.
 */
using System.Collections.Generic;

using Rhino.Geometry;

namespace Kangaroo.Joey
{
    public class PhysicalSystem
    {
        public List<Particle> Particles;
        public List<Constraint> Constraints;

        public PhysicalSystem()
        {
            Particles = new List<Particle>();
            Constraints = new List<Constraint>();
        }


        public void AddParticle(Point3d P)
        {
            Particles.Add(new Particle(P));
        }

        public void AddSpring(int Start, int End, double RestLength, double Stiffness)
        {
            Constraints.Add(new Spring(Start, End, RestLength, Stiffness));
        }

        public void AddUnary(int Point, Vector3d Force)
        {
            Constraints.Add(new Unary(Point, Force));
        }

        public void Clear()
        {
            Particles.Clear();
            Constraints.Clear();
        }

        public int ParticleCount()
        {
            return Particles.Count;
        }


        public Point3d[] GetPositions()
        {
            Point3d[] P = new Point3d[ParticleCount()];

            for (int i = 0; i < P.Length; i++)
            {
                P[i] = Particles[i].Position;
            }

            return P;
        }

        /// <summary>
        /// Anchors and AnchorLocations are parallel lists: Anchors[i] names a particle that is
        /// pinned to AnchorLocations[i] on every iteration and given zero velocity, so it stays
        /// put.
        /// </summary>
        public void Step(List<int> Anchors, List<Point3d> AnchorLocations)
        {
            for (int j = 0; j < 10; j++)
            {
                // Constraints see positions shifted by the current velocity guess, and the shift
                // is undone before the guess is replaced.
                foreach (Particle P in Particles)
                {
                    P.Position += P.VelocityGuess;
                }

                foreach (Constraint C in Constraints)
                {
                    C.Apply(ref Particles);
                }

                foreach (Particle P in Particles)
                {
                    // The previous velocity enters with weight 10, which also keeps WeightSum
                    // above zero; for example, one constraint adding move m with weight 1 gives (m
                    // + 10v) / 11.
                    P.MoveSum += 10 * P.Velocity;
                    P.WeightSum += 10;
                    Vector3d Move = P.MoveSum / P.WeightSum;
                    P.Position -= P.VelocityGuess;
                    P.VelocityGuess = Move;
                }

                for (int i = 0; i < Anchors.Count; i++)
                {
                    Particles[Anchors[i]].Position = AnchorLocations[i];
                    Particles[Anchors[i]].VelocityGuess = Vector3d.Zero;
                }
                
                foreach (Particle P in Particles)
                {
                    P.ClearForces();
                }
            }

            foreach (Particle P in Particles)
            {
                // Damping by 0.99 shrinks the velocity on every step before it is added to the
                // position.
                P.VelocityGuess *= 0.99;
                P.Velocity = P.VelocityGuess;
                P.Position += P.Velocity;
            }
        }

    }
}
