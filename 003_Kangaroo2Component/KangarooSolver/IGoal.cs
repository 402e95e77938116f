using Rhino.Geometry;

namespace KangarooSolver
{
    /// <summary>A goal: from the current positions of its particles it computes the moves that would satisfy it, each with a weight.</summary>
    public interface IGoal
    {
        /// <summary>Particle index of each of the goal's points; null until the solver assigns them.</summary>
        int[] PIndex { get; set; }
        /// <summary>Initial positions used to find or create the particles; null for goals given by index.</summary>
        Point3d[] PPos { get; set; }
        Vector3d[] Move { get; }
        double[] Weighting { get; }
        /// <summary>World axes on which the weights count (1) or not (0).</summary>
        Vector3d Axes { get; }
        /// <summary>Fills Move and Weighting from the positions of all particles. Writes only the goal's own state.</summary>
        void Calculate(Point3d[] positions);
        /// <summary>The goal's current geometry.</summary>
        object Output(Point3d[] positions);
    }

    public abstract class GoalObject : IGoal
    {
        public int[] PIndex { get; set; }
        public Point3d[] PPos { get; set; }
        public Vector3d[] Move { get; protected set; }
        public double[] Weighting { get; protected set; }
        public virtual Vector3d Axes { get { return new Vector3d(1, 1, 1); } }
        public abstract void Calculate(Point3d[] positions);

        public virtual object Output(Point3d[] positions) { return Points(positions); }

        /// <summary>The goal's current points; also sizes Move and Weighting (all zero, i.e. no effect).</summary>
        protected Point3d[] Start(Point3d[] positions)
        {
            int n = PIndex.Length;
            Move = new Vector3d[n];
            Weighting = new double[n];
            return Points(positions);
        }

        protected Point3d[] Points(Point3d[] positions)
        {
            var p = new Point3d[PIndex.Length];
            for (int i = 0; i < p.Length; i++) p[i] = positions[PIndex[i]];
            return p;
        }

        protected void SetWeights(double w)
        {
            for (int i = 0; i < Weighting.Length; i++) Weighting[i] = w;
        }
    }
}
