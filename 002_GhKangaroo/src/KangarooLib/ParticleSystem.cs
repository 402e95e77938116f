/*
 * Advances a particle simulation in place. Each public Integrate method hands Run a scheme number.
 * Run stores per-call state (inverse masses, axis locks, a start snapshot, drag and the unary
 * force list) in private fields and pins the anchors. For each sub-step it advances rows 0-5 using
 * Deriv, which sums drag, unary, spring, projection and element forces, then applies Constrain,
 * Floor and Hold. Each force type is a set of parallel lists indexed by one force number k.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using Rhino.Geometry;

namespace KangarooLib
{
    /// <summary>
    /// The particles (rows of m_particles: 0-2 position, 3-5 velocity, 6-8 last net force, 9 0.5/mass,
    /// 10 row 9 times the time step, 11 row 10 times the time step) and the per-force index and
    /// parameter lists that KangarooA fills on reset. The Integrate methods step them in place.
    /// </summary>
    public class ParticleSystem
    {
        /// <summary>
        /// m_settle, m_restitution and m_tumble are read only by Floor. Run overwrites m_KE after
        /// its sub-steps and adds one to m_iteration per call.
        /// </summary>
        public double m_settle, m_restitution, m_tumble, m_KE;
        public int m_iteration;
        /// <summary>
        /// Every row must hold one entry per particle: Run takes the count n from row 0 and indexes
        /// the other rows up to it.
        /// </summary>
        public double[][] m_particles = new double[12][];

        /// <summary>
        /// Entries are particle indices. The k-th entry of m_anchors is moved to the k-th point of
        /// the anchorPoints passed to Integrate, when that point exists.
        /// </summary>
        public List<int> m_anchors = new List<int>(), m_fixedanchors = new List<int>(), m_anchorXYZ = new List<int>(), m_loc_index = new List<int>(), m_PointParticles = new List<int>();
        public List<bool> m_anchorX = new List<bool>(), m_anchorY = new List<bool>(), m_anchorZ = new List<bool>();

        // Forces some component of the project creates, stepped below.
        public List<double> m_spring_stiff = new List<double>(), m_spring_damp = new List<double>(), m_spring_length = new List<double>(), m_spring_upperCutoff = new List<double>(), m_spring_lowerCutoff = new List<double>(), m_spring_plasticity = new List<double>(), m_anchorspringsticky = new List<double>();
        /// <summary>
        /// Spring k joins m_spring_start[k] to m_spring_end[k]. Every other spring list must be at
        /// least as long as m_spring_start, since Deriv and Constrain index them all by k.
        /// </summary>
        public List<int> m_spring_start = new List<int>(), m_spring_end = new List<int>();
        public List<bool> m_spring_broken = new List<bool>();
        public List<Vector3d> m_uforcevector = new List<Vector3d>(), m_ProjV = new List<Vector3d>(), m_TLockTrans = new List<Vector3d>();
        public List<int> m_unary = new List<int>(), m_ProjFP1 = new List<int>(), m_ProjFP2 = new List<int>(), m_Tlock1 = new List<int>(), m_Tlock2 = new List<int>();
        public List<double> m_Tet_E = new List<double>(), m_Tet_Nu = new List<double>(), m_Tri_E = new List<double>(), m_Tri_Nu = new List<double>(), m_sphere_coll_rad = new List<double>(), m_RB_strength = new List<double>();
        public List<int> m_Tet_V0 = new List<int>(), m_Tet_V1 = new List<int>(), m_Tet_V2 = new List<int>(), m_Tet_V3 = new List<int>(), m_Tri_V0 = new List<int>(), m_Tri_V1 = new List<int>(), m_Tri_V2 = new List<int>();
        /// <summary>
        /// Per element, these hold the rest metric G (dot products of the rest edges) and the
        /// four-index elasticity D that Element reads. Triangles use indices 0-1 and tetrahedra
        /// indices 0-2.
        /// </summary>
        public List<double[,]> m_Tet_MetricTensor = new List<double[,]>(), m_Tri_MetricTensor = new List<double[,]>();
        public List<double[,,,]> m_Tet_Elasticity = new List<double[,,,]>(), m_Tri_Elasticity = new List<double[,,,]>();
        /// <summary>
        /// Each sphere-collision group is a list of particle indices tested pairwise. Each rigid
        /// body lists its attached particles, paired by position with the offsets in m_RB_relative.
        /// </summary>
        public List<List<int>> m_sphere_coll_centers = new List<List<int>>(), m_RB_attached = new List<List<int>>();
        public List<int> m_RB_CofM = new List<int>(), m_RB_X = new List<int>(), m_RB_Y = new List<int>(), m_RB_Z = new List<int>();
        public List<List<Vector3d>> m_RB_relative = new List<List<Vector3d>>();

        // Force types that no component of the project creates: filled and cleared only.
        public List<double> m_BoxCollide_strength = new List<double>(), m_BoxCollide_VolumePreserve = new List<double>(), m_BoxCollideAX = new List<double>(), m_BoxCollideAY = new List<double>(), m_BoxCollideAZ = new List<double>(), m_BoxCollideBX = new List<double>(), m_BoxCollideBY = new List<double>(), m_BoxCollideBZ = new List<double>(), m_BoxCollide_A_Volume = new List<double>(), m_BoxCollide_B_Volume = new List<double>(), m_BoxCollide_DimPreserve = new List<double>();
        public List<int> m_BoxCollideA1 = new List<int>(), m_BoxCollideA2 = new List<int>(), m_BoxCollideB1 = new List<int>(), m_BoxCollideB2 = new List<int>();
        public List<double> m_mirrstrength = new List<double>(), m_LL_Strength = new List<double>(), m_LL_UCutoff = new List<double>(), m_LL_LCutoff = new List<double>(), m_LL_Offset = new List<double>(), m_LL_DistanceCheck = new List<double>();
        public List<int> m_mirrA = new List<int>(), m_mirrB = new List<int>(), m_mirrC = new List<int>(), m_mirrD = new List<int>(), m_LL_Exponent = new List<int>(), m_LL_L1A = new List<int>(), m_LL_L1B = new List<int>(), m_LL_L2A = new List<int>(), m_LL_L2B = new List<int>();
        public List<double> m_FDdamping = new List<double>(), m_FDstiffness = new List<double>(), m_FDrestLength = new List<double>(), m_FDtargetForce = new List<double>(), m_plaw_strength = new List<double>(), m_plaw_cutoff = new List<double>(), m_pcutoff_sq = new List<double>();
        public List<int> m_FDspringStart = new List<int>(), m_FDspringEnd = new List<int>(), m_plaw_exponent = new List<int>(), m_plaw_start = new List<int>(), m_plaw_end = new List<int>();
        public List<double> m_SoapWarp = new List<double>(), m_SoapWeft = new List<double>(), m_TriWeightWeight = new List<double>();
        public List<bool> m_TriWeightCotan = new List<bool>(), m_windRel = new List<bool>(), m_GS_Space = new List<bool>();
        public List<int> m_SoapP0 = new List<int>(), m_SoapP1 = new List<int>(), m_SoapP2 = new List<int>(), m_TriWeightP0 = new List<int>(), m_TriWeightP1 = new List<int>(), m_TriWeightP2 = new List<int>();
        public List<double> m_bendstiff = new List<double>(), m_bendChordMd = new List<double>(), m_pressure = new List<double>(), m_windStrength = new List<double>(), m_hydroDensity = new List<double>();
        public List<int> m_bend1 = new List<int>(), m_bend2 = new List<int>(), m_bend3 = new List<int>(), m_press1 = new List<int>(), m_press2 = new List<int>(), m_press3 = new List<int>(), m_windWaterline = new List<int>(), m_wind1 = new List<int>(), m_wind2 = new List<int>(), m_wind3 = new List<int>(), m_hydro1 = new List<int>(), m_hydro2 = new List<int>(), m_hydro3 = new List<int>();
        public List<Vector3d> m_windvector = new List<Vector3d>();
        public List<double> m_shearStrength = new List<double>(), m_shearHeight = new List<double>(), m_shearCutoff = new List<double>(), m_shearcutoff_sq = new List<double>(), m_VortexStrength = new List<double>(), m_VortexCutoff = new List<double>(), m_VortexCutoff_sq = new List<double>();
        public List<int> m_shearExponent = new List<int>(), m_shearStart = new List<int>(), m_shearEnd = new List<int>(), m_shearPoint = new List<int>(), m_VortexExponent = new List<int>(), m_VortexStart = new List<int>(), m_VortexEnd = new List<int>(), m_VortexPoint = new List<int>();
        public List<double> m_Planrstrength = new List<double>(), m_Conicstrength = new List<double>(), m_Eqstrength = new List<double>();
        public List<int> m_planr1 = new List<int>(), m_planr2 = new List<int>(), m_planr3 = new List<int>(), m_planr4 = new List<int>(), m_conic0 = new List<int>(), m_conic1 = new List<int>(), m_conic2 = new List<int>(), m_conic3 = new List<int>(), m_conic4 = new List<int>();
        public List<int> m_Eq1_start = new List<int>(), m_Eq1_end = new List<int>(), m_Eq2_start = new List<int>(), m_Eq2_end = new List<int>(), m_Eq3_start = new List<int>(), m_Eq3_end = new List<int>(), m_Eq4_start = new List<int>(), m_Eq4_end = new List<int>();
        public List<double> m_Pullstrength = new List<double>(), m_PullMstrength = new List<double>(), m_PullCstrength = new List<double>(), m_GasK = new List<double>(), m_GasVol = new List<double>(), m_CollideHardness = new List<double>(), m_CollideMHardness = new List<double>(), m_CollideMTraction = new List<double>(), m_ReMeshStrength = new List<double>(), m_rocketStrength = new List<double>();
        public List<Brep> m_constraint = new List<Brep>(), m_collidesurf = new List<Brep>();
        public List<Mesh> m_constraintM = new List<Mesh>(), m_CollideMesh = new List<Mesh>(), m_ReMeshMesh = new List<Mesh>();
        public List<Curve> m_pullcurve = new List<Curve>();
        public List<List<int>> m_srf_constraint = new List<List<int>>(), m_mesh_constraint = new List<List<int>>(), m_pullcurvepoint = new List<List<int>>(), m_GasV0 = new List<List<int>>(), m_GasV1 = new List<List<int>>(), m_GasV2 = new List<List<int>>(), m_srf_collide = new List<List<int>>(), m_mesh_collide = new List<List<int>>(), m_ReMeshVertices = new List<List<int>>();
        public List<List<bool>> m_inside = new List<List<bool>>(), m_mesh_inside = new List<List<bool>>();
        public List<int> m_rocket1 = new List<int>(), m_rocket2 = new List<int>(), m_EqSumPoint1 = new List<int>(), m_EqSumPoint2 = new List<int>(), m_EqSumPoint3 = new List<int>(), m_EqSumPoint4 = new List<int>(), m_HingesPoint1 = new List<int>(), m_HingesPoint2 = new List<int>(), m_HingesPoint3 = new List<int>(), m_HingesPoint4 = new List<int>();
        public List<double> m_EqSumStrength = new List<double>(), m_HingesStrength = new List<double>(), m_HingesRestAngle = new List<double>(), m_alignstrength = new List<double>(), m_aligncutoff = new List<double>(), m_acutoff_sq = new List<double>(), m_alignanglerange = new List<double>();
        public List<int> m_alignexponent = new List<int>(), m_align1 = new List<int>(), m_align2 = new List<int>(), m_align3 = new List<int>(), m_align4 = new List<int>();
        public List<double> m_LapStrength = new List<double>(), m_InvNcount = new List<double>(), m_GS_strength = new List<double>(), m_FairStrength = new List<double>(), m_FairInvNcount = new List<double>(), m_LevelThreshold = new List<double>(), m_LevelStrength = new List<double>(), m_developStrength = new List<double>();
        public List<int> m_LapWeighting = new List<int>(), m_LapCenter = new List<int>(), m_GS_Centre = new List<int>(), m_FairWeighting = new List<int>(), m_FairCenter = new List<int>(), m_LevelSetPoint = new List<int>(), m_developCenter = new List<int>();
        public List<List<int>> m_LapNeighbours = new List<List<int>>(), m_GS_Geo = new List<List<int>>(), m_GS_Neighbours = new List<List<int>>(), m_FairNeighbours = new List<List<int>>(), m_LevelSetCharges = new List<List<int>>(), m_developNeighbours = new List<List<int>>();
        public List<double> m_EqNStrength = new List<double>(), m_EqAngStrength = new List<double>(), m_StressAlign_strength = new List<double>(), m_PL_strength = new List<double>(), m_PL_Ucutoff = new List<double>(), m_PL_Offset = new List<double>();
        public List<List<int>> m_EqNLineStarts = new List<List<int>>(), m_EqNLineEnds = new List<List<int>>(), m_EqAngStart = new List<List<int>>(), m_EqAngJoint = new List<List<int>>(), m_EqAngFinal = new List<List<int>>(), m_StressAlign_starts = new List<List<int>>(), m_StressAlign_ends = new List<List<int>>(), m_PL_Pts = new List<List<int>>();
        public List<int> m_PL_S = new List<int>(), m_PL_E = new List<int>();

        // State of the running Integrate call.
        List<Vector3d> m_uf;
        double m_drag;
        /// <summary>
        /// m_lock is indexed [axis, particle], m_w holds inverse masses and m_hold the positions
        /// Hold restores. Run rebuilds all of them on every call.
        /// </summary>
        bool[,] m_lock;
        double[] m_w;
        double[][] m_hold;

        public ParticleSystem()
        {
            // Rows start as empty arrays rather than null, so Run can read their Length before the
            // caller allocates them.
            for (int i = 0; i < 12; i++) m_particles[i] = new double[0];
        }

        /// <summary>Empties every list and zeroes the counters; the particle rows are reallocated by the caller.</summary>
        public void Clear()
        {
            // GetFields with no flags returns only public fields, and the generic-type test keeps
            // just the List fields. The private per-call state, the scalar settings and
            // m_particles are left as they are.
            foreach (var f in GetType().GetFields())
                if (f.FieldType.IsGenericType && f.GetValue(this) is IList l) l.Clear();
            m_iteration = 0;
            m_KE = 0;
        }

        /// <summary>Velocity Verlet.</summary>
        public void IntegrateVV(double drag, bool floor, double staticFriction, double kineticFriction, bool sound, List<Point3d> anchorPoints, int subIterations, double timeStep)
        { Run(0, m_uforcevector, drag, floor, staticFriction, kineticFriction, sound, anchorPoints, subIterations, timeStep); }

        /// <summary>Yoshida's sixth-order symplectic composition of seven leapfrog stages.</summary>
        public void IntegrateY6(double drag, bool floor, double staticFriction, double kineticFriction, bool sound, List<Point3d> anchorPoints, int subIterations, double timeStep)
        { Run(1, m_uforcevector, drag, floor, staticFriction, kineticFriction, sound, anchorPoints, subIterations, timeStep); }

        /// <summary>Semi-implicit Euler, with the given unary force vectors in place of the stored ones.</summary>
        public void IntegrateArchimedes(List<Vector3d> unaryForces, double drag, bool floor, double staticFriction, double kineticFriction, bool sound, List<Point3d> anchorPoints, int subIterations, double timeStep)
        { Run(2, unaryForces, drag, floor, staticFriction, kineticFriction, sound, anchorPoints, subIterations, timeStep); }

        /// <summary>Classic fourth-order Runge-Kutta.</summary>
        public void IntegrateArchimedesRK(double drag, bool floor, double staticFriction, double kineticFriction, bool sound, List<Point3d> anchorPoints, int subIterations, double timeStep)
        { Run(3, m_uforcevector, drag, floor, staticFriction, kineticFriction, sound, anchorPoints, subIterations, timeStep); }

        /// <summary>
        /// The seven weights are symmetric and sum to 1 (2 × 0.7845 + 2 × 0.2356 − 2 × 1.1777 +
        /// 1.3152 ≈ 1), so one pass covers one time step. The two negative stages step backward in
        /// time.
        /// </summary>
        static readonly double[] Yoshida6 = { 0.784513610477560, 0.235573213359357, -1.17767998417887, 1.31518632068391, -1.17767998417887, 0.235573213359357, 0.784513610477560 };

        /// <summary>
        /// If sub is zero or below, no step runs, but the kinetic energy is still recomputed and
        /// the call still counts in m_iteration.
        /// </summary>
        void Run(int scheme, List<Vector3d> uf, double drag, bool floor, double sf, double kf, bool sound, List<Point3d> anchorPoints, int sub, double dt)
        {
            double[][] P = m_particles;
            int n = P[0].Length;
            // Deriv reads the unary forces from m_uf, which is how IntegrateArchimedes substitutes
            // its own vectors for m_uforcevector.
            m_uf = uf; m_drag = drag;
            m_w = new double[n];
            m_lock = new bool[3, n];
            for (int i = 0; i < n; i++)
            {
                // Row 9 holds 0.5/mass, so the weight is the inverse mass. For example, mass 2
                // gives row 9 = 0.25 and m_w = 0.5; with dt = 0.1, row 10 becomes 0.025 and row 11
                // becomes 0.0025.
                m_w[i] = 2 * P[9][i];
                P[10][i] = P[9][i] * dt;
                P[11][i] = P[10][i] * dt;
            }
            // m_lock is new each call, so locks last for one call only. Lock only ORs, so a
            // particle listed with X alone in m_anchorXYZ and also in m_anchors ends up locked on
            // all three axes.
            foreach (int i in m_fixedanchors) Lock(i, true, true, true);
            for (int k = 0; k < m_anchorXYZ.Count; k++) Lock(m_anchorXYZ[k], m_anchorX[k], m_anchorY[k], m_anchorZ[k]);
            for (int k = 0; k < m_anchors.Count; k++)
            {
                Lock(m_anchors[k], true, true, true);
                // A null or too-short anchorPoints list leaves the remaining anchors locked where
                // they are.
                if (anchorPoints == null || k >= anchorPoints.Count) continue;
                for (int c = 0; c < 3; c++) P[c][m_anchors[k]] = anchorPoints[k][c];
            }
            // The snapshot is taken after the anchors move, so Hold pins them at their targets.
            // The first Hold also zeroes every locked velocity before any force acts.
            m_hold = new double[3][];
            for (int c = 0; c < 3; c++) m_hold[c] = (double[])P[c].Clone();
            Hold();

            bool impact = false;
            for (int s = 0; s < sub; s++)
            {
                double[] z0 = floor ? (double[])P[2].Clone() : null, w0 = floor ? (double[])P[5].Clone() : null;
                if (scheme == 0)
                {
                    // y shares the position arrays of P, so after the loop it holds the new
                    // positions with an Euler-predicted velocity. d1 is the acceleration there,
                    // and averaging it with d0 gives the velocity update. The prediction matters
                    // because drag and spring damping depend on velocity.
                    double[][] d0 = Deriv(P), y = new double[6][];
                    for (int c = 0; c < 3; c++)
                    {
                        y[c] = P[c]; y[c + 3] = new double[n];
                        for (int i = 0; i < n; i++)
                        {
                            P[c][i] += d0[c][i] * dt + 0.5 * d0[c + 3][i] * dt * dt;
                            y[c + 3][i] = P[c + 3][i] + d0[c + 3][i] * dt;
                        }
                    }
                    double[][] d1 = Deriv(y);
                    for (int c = 3; c < 6; c++)
                        for (int i = 0; i < n; i++) P[c][i] += 0.5 * (d0[c][i] + d1[c][i]) * dt;
                }
                else if (scheme == 1)
                {
                    foreach (double w in Yoshida6)
                    {
                        // Drift, kick, drift; the kick takes the forces at the mean of the old and
                        // new velocity (a few fixed-point passes), so damping keeps the stage symmetric.
                        double h = w * dt;
                        Drift(P, 0.5 * h);
                        double[][] v0 = new double[6][], y = new double[6][];
                        for (int c = 0; c < 3; c++) { y[c] = P[c]; v0[c + 3] = (double[])P[c + 3].Clone(); y[c + 3] = new double[n]; }
                        // On the first pass P still holds v0, so the mean is v0 itself; each later
                        // pass uses the velocity the previous pass produced.
                        for (int it = 0; it < 3; it++)
                        {
                            for (int c = 3; c < 6; c++)
                                for (int i = 0; i < n; i++) y[c][i] = 0.5 * (v0[c][i] + P[c][i]);
                            double[][] d = Deriv(y);
                            for (int c = 3; c < 6; c++)
                                for (int i = 0; i < n; i++) P[c][i] = v0[c][i] + d[c][i] * h;
                        }
                        Drift(P, 0.5 * h);
                    }
                }
                else if (scheme == 2)
                {
                    // Velocities are updated first, and Drift then moves positions with the new
                    // velocities, which makes this Euler step semi-implicit.
                    double[][] d = Deriv(P);
                    for (int c = 3; c < 6; c++)
                        for (int i = 0; i < n; i++) P[c][i] += d[c][i] * dt;
                    Drift(P, dt);
                }
                else
                {
                    // Offset returns copies, so P changes only in the weighted sum below. Each
                    // stage still overwrites rows 6-8 through Deriv.
                    double[][] k1 = Deriv(P), k2 = Deriv(Offset(P, k1, 0.5 * dt)), k3 = Deriv(Offset(P, k2, 0.5 * dt)), k4 = Deriv(Offset(P, k3, dt));
                    for (int c = 0; c < 6; c++)
                        for (int i = 0; i < n; i++) P[c][i] += dt / 6 * (k1[c][i] + 2 * k2[c][i] + 2 * k3[c][i] + k4[c][i]);
                }
                // The order matters. Body rewrites its axis particles without checking locks, and
                // the Hold that follows restores locked coordinates, so the locks win at the end
                // of every sub-step.
                Constrain(dt);
                if (floor) impact |= Floor(sf, kf, z0, w0, dt);
                Hold();
            }

            m_KE = 0;
            for (int i = 0; i < n; i++)
                m_KE += 0.25 / P[9][i] * (P[3][i] * P[3][i] + P[4][i] * P[4][i] + P[5][i] * P[5][i]);
            m_iteration++;
            if (sound && impact) System.Media.SystemSounds.Asterisk.Play();
        }

        void Lock(int i, bool x, bool y, bool z)
        {
            m_lock[0, i] |= x; m_lock[1, i] |= y; m_lock[2, i] |= z;
        }

        /// <summary>
        /// A lock on any single axis makes the particle not free, so Share and Body give it zero
        /// weight on all three axes.
        /// </summary>
        bool Free(int i) { return !(m_lock[0, i] || m_lock[1, i] || m_lock[2, i]); }

        /// <summary>Puts locked coordinates back where the call started them, at rest.</summary>
        void Hold()
        {
            for (int c = 0; c < 3; c++)
                for (int i = 0; i < m_w.Length; i++)
                    if (m_lock[c, i]) { m_particles[c][i] = m_hold[c][i]; m_particles[c + 3][i] = 0; }
        }

        /// <summary>
        /// Drift ignores locks. Locked coordinates stay put only because Hold has zeroed their
        /// velocity and Deriv gives them zero acceleration.
        /// </summary>
        static void Drift(double[][] P, double h)
        {
            for (int c = 0; c < 3; c++)
                for (int i = 0; i < P[c].Length; i++) P[c][i] += P[c + 3][i] * h;
        }

        static double[][] Offset(double[][] y, double[][] d, double h)
        {
            double[][] r = new double[6][];
            for (int c = 0; c < 6; c++)
            {
                r[c] = (double[])y[c].Clone();
                for (int i = 0; i < r[c].Length; i++) r[c][i] += d[c][i] * h;
            }
            return r;
        }

        static Vector3d X(double[][] s, int i) { return new Vector3d(s[0][i], s[1][i], s[2][i]); }
        static Vector3d V(double[][] s, int i) { return new Vector3d(s[3][i], s[4][i], s[5][i]); }
        static void Add(double[][] s, int row, int i, Vector3d v) { s[row][i] += v.X; s[row + 1][i] += v.Y; s[row + 2][i] += v.Z; }

        /// <summary>
        /// Time derivative of the state y (rows 0-2 position, 3-5 velocity): velocity, then the
        /// acceleration from every force. Locked coordinates get zero. The net forces go to rows 6-8.
        /// </summary>
        double[][] Deriv(double[][] y)
        {
            int n = y[0].Length;
            double[][] f = new double[3][];
            for (int c = 0; c < 3; c++)
            {
                f[c] = new double[n];
                // Drag is a force proportional to velocity and independent of mass, so the
                // resulting deceleration is drag × v / mass and a heavier particle slows less.
                for (int i = 0; i < n; i++) f[c][i] = -m_drag * y[c + 3][i];
            }
            // The loop stops at the shorter of m_unary and the force list, so an override list
            // that is too short leaves the remaining unary particles without a force.
            for (int k = 0; k < m_unary.Count && k < m_uf.Count; k++) Add(f, 0, m_unary[k], m_uf[k]);
            for (int k = 0; k < m_spring_start.Count; k++)
            {
                int a = m_spring_start[k], b = m_spring_end[k];
                Vector3d d = X(y, b) - X(y, a);
                double L = d.Length, up = m_spring_upperCutoff[k], lo = m_spring_lowerCutoff[k];
                // A cutoff of zero or less is switched off. Otherwise a spring beyond a cutoff
                // exerts nothing: for example, an upper cutoff of 2 skips a spring of length 2.5.
                if (m_spring_broken[k] || L < 1e-12 || (up > 0 && L > up) || (lo > 0 && L < lo)) continue;
                d /= L;
                // d points from a to b, so stretching pulls the ends together. For example,
                // stiffness 10, rest length 1, length 1.2 and no relative speed give a pull of 2
                // on each end. The damping term opposes the ends separating or closing.
                Vector3d t = (m_spring_stiff[k] * (L - m_spring_length[k]) + m_spring_damp[k] * ((V(y, b) - V(y, a)) * d)) * d;
                Add(f, 0, a, t); Add(f, 0, b, -t);
            }
            for (int k = 0; k < m_ProjFP1.Count; k++)
            {
                // Along P1->P2, scaled so that its projection onto V stays |V|.
                Vector3d u = X(y, m_ProjFP2[k]) - X(y, m_ProjFP1[k]), v = m_ProjV[k];
                u.Unitize();
                double p = u * v;
                // |t| = |v|² / |p|, so this skip caps t at 1000·|v|. It also drops a zero V and
                // any direction nearly perpendicular to V.
                if (Math.Abs(p) <= 1e-3 * v.Length) continue;
                Vector3d t = u * (v.SquareLength / p);
                Add(f, 0, m_ProjFP2[k], t); Add(f, 0, m_ProjFP1[k], -t);
            }
            for (int k = 0; k < m_Tet_V0.Count; k++)
                Element(y, f, new[] { m_Tet_V0[k], m_Tet_V1[k], m_Tet_V2[k], m_Tet_V3[k] }, m_Tet_MetricTensor[k], m_Tet_Elasticity[k]);
            for (int k = 0; k < m_Tri_V0.Count; k++)
                Element(y, f, new[] { m_Tri_V0[k], m_Tri_V1[k], m_Tri_V2[k] }, m_Tri_MetricTensor[k], m_Tri_Elasticity[k]);

            double[][] r = new double[6][];
            for (int c = 0; c < 3; c++)
            {
                r[c] = new double[n]; r[c + 3] = new double[n];
                for (int i = 0; i < n; i++)
                {
                    // Rows 6-8 are overwritten on every evaluation, trial states included, so
                    // after a step they hold the forces of the last evaluation. Locked coordinates
                    // keep their force here too.
                    m_particles[c + 6][i] = f[c][i];
                    if (m_lock[c, i]) continue;
                    r[c][i] = y[c + 3][i];
                    // Multiplying by the inverse mass turns force into acceleration, while locked
                    // coordinates keep zero in both derivative rows.
                    r[c + 3][i] = f[c][i] * m_w[i];
                }
            }
            return r;
        }

        /// <summary>
        /// Constant-strain element on edges e_a = x_(a+1) - x_0: Green strain from the current edge
        /// metric minus the rest metric G, stress = D:strain, energy = rest measure * stress:strain / 2
        /// (rest measure sqrt(det G)/2 for a triangle, /6 for a tetrahedron); the forces are its gradient.
        /// </summary>
        static void Element(double[][] y, double[][] f, int[] v, double[,] G, double[,,,] D)
        {
            int m = v.Length - 1;
            Vector3d[] e = new Vector3d[m];
            for (int a = 0; a < m; a++) e[a] = X(y, v[a + 1]) - X(y, v[0]);
            double[,] eps = new double[m, m];
            for (int a = 0; a < m; a++)
                for (int b = 0; b < m; b++) eps[a, b] = 0.5 * (e[a] * e[b] - G[a, b]);
            double det = m == 2 ? G[0, 0] * G[1, 1] - G[0, 1] * G[1, 0]
                : G[0, 0] * (G[1, 1] * G[2, 2] - G[1, 2] * G[2, 1]) - G[0, 1] * (G[1, 0] * G[2, 2] - G[1, 2] * G[2, 0]) + G[0, 2] * (G[1, 0] * G[2, 1] - G[1, 1] * G[2, 0]);
            // The absolute value gives an inverted rest shape the same measure. For example, rest
            // edges of unit length along x and y give G = identity, det 1 and rest 0.5, which is
            // the triangle's area.
            double rest = Math.Sqrt(Math.Abs(det)) / (m == 2 ? 2 : 6);
            for (int a = 0; a < m; a++)
            {
                Vector3d t = Vector3d.Zero;
                for (int b = 0; b < m; b++)
                {
                    double s = 0;
                    for (int c = 0; c < m; c++)
                        for (int d = 0; d < m; d++) s += D[a, b, c, d] * eps[c, d];
                    t += s * e[b];
                }
                t *= -rest;
                // Vertex 0 takes the negated sum of the other vertices' forces, so the forces of
                // each element add to zero.
                Add(f, 0, v[a + 1], t); Add(f, 0, v[0], -t);
            }
        }

        /// <summary>
        /// Hard rules applied after each step: translation locks, sphere collisions, rigid bodies
        /// and spring plasticity. Moves are shared by inverse mass; locked particles do not move.
        /// </summary>
        void Constrain(double dt)
        {
            double[][] P = m_particles;
            for (int k = 0; k < m_Tlock1.Count; k++)
            {
                int a = m_Tlock1[k], b = m_Tlock2[k];
                // Share makes b − a equal the translation exactly. For example, with equal masses
                // and an error of 0.2 along x, each particle moves 0.1; if b is locked, a moves
                // the full 0.2. The relative velocity is zeroed the same way.
                Share(a, b, X(P, b) - X(P, a) - m_TLockTrans[k], V(P, b) - V(P, a));
            }
            for (int k = 0; k < m_sphere_coll_centers.Count; k++)
            {
                List<int> c = m_sphere_coll_centers[k];
                // Centres that are closer than twice the radius are pushed to exactly that
                // distance, and only a closing normal velocity is removed. Pairs are resolved one
                // at a time, so a later push can reopen an earlier overlap.
                double d2 = 2 * m_sphere_coll_rad[k];
                for (int i = 0; i < c.Count; i++)
                    for (int j = i + 1; j < c.Count; j++)
                    {
                        Vector3d d = X(P, c[j]) - X(P, c[i]);
                        double L = d.Length;
                        if (L >= d2 || L < 1e-12 || c[i] == c[j]) continue;
                        d /= L;
                        double vn = (V(P, c[j]) - V(P, c[i])) * d;
                        Share(c[i], c[j], (L - d2) * d, vn < 0 ? vn * d : Vector3d.Zero);
                    }
            }
            for (int k = 0; k < m_RB_CofM.Count; k++) Body(k, dt);
            for (int k = 0; k < m_spring_start.Count; k++)
            {
                double p = m_spring_plasticity[k], rest = m_spring_length[k];
                double ext = (X(P, m_spring_end[k]) - X(P, m_spring_start[k])).Length - rest;
                // Past the limit, the rest length follows the stretch so that exactly p × rest of
                // it remains. For example, rest 1, p 0.1 and length 1.3 give ext 0.3 and a new
                // rest length of 1.2. A p of zero or less never yields.
                if (p > 0 && Math.Abs(ext) > p * rest) m_spring_length[k] = rest + ext - Math.Sign(ext) * p * rest;
            }
        }

        /// <summary>Removes the position error dx and velocity error dv of b relative to a.</summary>
        void Share(int a, int b, Vector3d dx, Vector3d dv)
        {
            // Each side moves in proportion to its inverse mass, so the heavier particle moves
            // less; when neither side has weight, the error stays.
            double wa = Free(a) ? m_w[a] : 0, wb = Free(b) ? m_w[b] : 0;
            if (wa + wb <= 0) return;
            Add(m_particles, 0, a, dx * (wa / (wa + wb))); Add(m_particles, 0, b, -dx * (wb / (wa + wb)));
            Add(m_particles, 3, a, dv * (wa / (wa + wb))); Add(m_particles, 3, b, -dv * (wb / (wa + wb)));
        }

        /// <summary>
        /// A rigid body: origin particle (mass) and unit axis particles (inertia about each axis).
        /// Each attached particle and the body are pulled together with compliance 1/(strength dt^2),
        /// then the frame is made orthonormal and its velocities those of a rigid motion.
        /// </summary>
        void Body(int k, double dt)
        {
            double[][] P = m_particles;
            int o = m_RB_CofM[k];
            int[] ax = { m_RB_X[k], m_RB_Y[k], m_RB_Z[k] };
            Vector3d O = X(P, o), vO = V(P, o), om = Vector3d.Zero;
            // Only the X and Y axis particles set the orientation, because Frame derives the third
            // axis. The Z particle's position is ignored here and is overwritten at the end.
            Vector3d[] e = Frame(X(P, ax[0]) - O, X(P, ax[1]) - O);
            // For a rigid rotation each relative velocity is ω × e_a. Summed over an orthonormal
            // frame, e_a × (ω × e_a) gives 3ω − ω = 2ω, so half the sum recovers ω.
            for (int a = 0; a < 3; a++) om += 0.5 * Vector3d.CrossProduct(e[a], V(P, ax[a]) - vO);
            bool free = Free(o);
            // A locked origin stops the body from translating in the corrections below, and a
            // locked axis particle stops it from turning about that axis.
            double im = free ? m_w[o] / 2 : 0;
            double[] iI = new double[3];
            for (int a = 0; a < 3; a++) iI[a] = free ? m_w[ax[a]] / 2 : 0;
            List<Vector3d> rel = m_RB_relative[k];
            List<int> att = m_RB_attached[k];
            for (int j = 0; j < rel.Count && j < att.Count; j++)
            {
                int p = att[j];
                if (p == o || Array.IndexOf(ax, p) >= 0) continue;
                Vector3d r = rel[j].X * e[0] + rel[j].Y * e[1] + rel[j].Z * e[2];
                Vector3d err = O + r - X(P, p);
                double L = err.Length;
                if (L < 1e-12) continue;
                Vector3d nrm = err / L, rn = Vector3d.CrossProduct(r, nrm), dth = Vector3d.Zero;
                double wp = Free(p) ? m_w[p] : 0, wb = im;
                // wb is the body's inverse mass at the contact. It is the translational part plus,
                // for each axis, the squared moment arm (r × n)·e_a times that axis's weight; dth
                // gathers the matching rotation.
                for (int a = 0; a < 3; a++) { double q = rn * e[a]; wb += q * q * iI[a]; dth -= q * iI[a] * e[a]; }
                // The compliance term softens the pull. For example, wp = 1, wb = 1 and strength ×
                // dt² = 1 give lam = L/3, so the particle covers a third of the gap.
                double lam = L / (wp + wb + 1 / (m_RB_strength[k] * dt * dt));
                // Each position change divided by dt is also added to the velocity, so the
                // correction carries into the motion.
                Add(P, 0, p, nrm * (wp * lam)); Add(P, 3, p, nrm * (wp * lam / dt));
                O -= nrm * (im * lam); vO -= nrm * (im * lam / dt);
                dth *= lam; om += dth / dt;
                // Adding dth × e_a turns the frame only to first order and stretches it, so it is
                // re-orthonormalised. Later attached particles see the updated frame, so the
                // result depends on list order.
                for (int a = 0; a < 3; a++) e[a] += Vector3d.CrossProduct(dth, e[a]);
                e = Frame(e[0], e[1]);
            }
            for (int c = 0; c < 3; c++) { P[c][o] = O[c]; P[c + 3][o] = vO[c]; }
            for (int a = 0; a < 3; a++)
            {
                Vector3d x = O + e[a], v = vO + Vector3d.CrossProduct(om, e[a]);
                for (int c = 0; c < 3; c++) { P[c][ax[a]] = x[c]; P[c + 3][ax[a]] = v[c]; }
            }
        }

        static Vector3d[] Frame(Vector3d x, Vector3d y)
        {
            // y loses its component along x, and the third axis is x × y, which makes a
            // right-handed orthonormal frame.
            x.Unitize();
            y -= (y * x) * x;
            y.Unitize();
            return new[] { x, y, Vector3d.CrossProduct(x, y) };
        }

        /// <summary>
        /// The floor z = 0: a particle below it is put on it. One that arrived from above (z0 and w0, its
        /// height and normal speed before the sub-step of length dt) reached the floor with the speed
        /// that the sub-step's mean acceleration gives at z = 0; that speed is reflected with the
        /// restitution and dropped under the settle speed, and one that was already on it is held
        /// there; its tangential speed stops when static friction holds it, else loses the kinetic
        /// friction share, and keeps the tumble fraction.
        /// Returns whether a particle hit the floor faster than the settle speed.
        /// </summary>
        bool Floor(double sf, double kf, double[] z0, double[] w0, double dt)
        {
            double[][] P = m_particles;
            bool impact = false;
            for (int i = 0; i < P[0].Length; i++)
            {
                if (P[2][i] >= 0 || m_lock[2, i]) continue;
                P[2][i] = 0;
                double vz = P[5][i];
                // Only the position is clamped, so a particle below the floor that is already
                // rising keeps its velocity.
                if (vz >= 0) continue;
                // With the mean acceleration a = (vz − w0)/dt, the speed at z = 0 is √(w0² −
                // 2·a·z0). For example, w0 = −1, vz = −2, dt = 0.1 and z0 = 0.05 give a = −10 and
                // hit ≈ 1.41. A particle that started on or below the floor gets 0, so it is held
                // rather than bounced.
                double hit = z0[i] > 0 ? Math.Sqrt(Math.Max(0, w0[i] * w0[i] - 2 * (vz - w0[i]) / dt * z0[i])) : 0;
                impact |= hit > m_settle;
                double vn = hit * m_restitution;
                if (vn < m_settle) vn = 0;
                double dv = vn - vz, t = Math.Sqrt(P[3][i] * P[3][i] + P[4][i] * P[4][i]);
                // dv, the change in normal velocity, scales both friction limits. For example,
                // tangential speed 2 with dv = 1, sf = 0.5 and kf = 0.3 slides, keeping (2 −
                // 0.3)/2 = 0.85 before the tumble factor. A tangential speed of 0 takes the
                // sticking branch when sf × dv is not negative, so t is never divided by zero
                // there.
                double keep = t <= sf * dv ? 0 : (t - kf * dv) / t;
                keep = Math.Max(0, keep) * m_tumble;
                P[3][i] *= keep; P[4][i] *= keep; P[5][i] = vn;
            }
            return impact;
        }
    }
}
