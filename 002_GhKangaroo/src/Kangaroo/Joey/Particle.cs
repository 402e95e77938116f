/*
 * Holds one particle's solver state: its position, the committed and tentative velocities, and the
 * weighted move sum and weight that constraints accumulate and ClearForces resets between
 * iterations.
 */
using Rhino.Geometry;

namespace Kangaroo.Joey
{
    public class Particle
    {
        public Point3d Position;
        public Vector3d MoveSum;
        public Vector3d Velocity;
        public Vector3d VelocityGuess;

        public double WeightSum;

        public Particle(Point3d P)
        {
            Position = P;
            MoveSum = Vector3d.Zero;
            WeightSum = 0;
            Velocity = Vector3d.Zero;
            VelocityGuess = Vector3d.Zero;
        }

        public void ClearForces()
        {
            MoveSum = Vector3d.Zero;
            WeightSum = 0;
        }
    }
}
