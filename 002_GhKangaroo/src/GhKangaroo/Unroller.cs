/*
 * Flattens a strip of faces by walking it triangle by triangle and folding everything not yet
 * placed about each shared edge into the plane of the face before it. The folds are made on the
 * triangulated input mesh, and at the end the moved positions are copied by index into a duplicate
 * made before triangulation. Two flag arrays record which triangles and vertices are already flat,
 * so each fold moves only the unplaced rest. The Unroll input caps how many folds run.
 */
using System;
using System.Linq;
using Grasshopper.Kernel;
using Rhino.Geometry;

/*
 * Take a strip of quads, that are flat, around a center line and unroll
 * them (approximately - assumes planar quads)
 */

namespace GhKangaroo
{
    public class Unroller : GH_Component
    {
        public Unroller() : base("Unroller", "Unroller", "Unroll a strip of quads", "Kangaroo", "Mesh") { }

        protected override void RegisterInputParams(GH_Component.GH_InputParamManager pManager)
        {
            pManager.AddMeshParameter("Strip", "M", "Mesh to unroll (must be a non looping strip of quads)", GH_ParamAccess.item);
            pManager.AddNumberParameter("Unroll", "T", "How much to unroll (0 keeps original, 1 is completely unrolled", GH_ParamAccess.item, 1);
        }

        protected override void RegisterOutputParams(GH_Component.GH_OutputParamManager pManager)
        {
            pManager.Register_MeshParam("Unrolled", "U", "Unrolled Mesh", GH_ParamAccess.item);
        }

        protected override void SolveInstance(IGH_DataAccess DA)
        {
            Mesh totalM = null;
            DA.GetData(0, ref totalM);
            double stopAt = 1.0;
            DA.GetData(1, ref stopAt);
            // The duplicate is taken before triangulation so the output keeps the input's faces;
            // copying back by index relies on triangulation leaving vertex indices unchanged.
            Mesh m = totalM.DuplicateMesh();

            //Convert Mesh to Triangles so it's easier to flatten
            totalM.Faces.ConvertQuadsToTriangles();

            //for keeping track of progress
            bool[] doneFaces = new bool[totalM.Faces.Count];
            // A vertex flagged here belongs to a face already laid flat and is never rotated
            // again. Hinge vertices are flagged with the first face that uses them, so later folds
            // pivot about them without moving them.
            bool[] doneVerts = new bool[totalM.Vertices.Count];

            //Find start face (the first face with two naked edges)
            int startFace = 0;
            // Only the first triangle with exactly two naked edges is taken. If none qualifies,
            // startFace stays 0 and nothing is flagged before the walk starts.
            for (int i = 0; i < totalM.Faces.Count; i++)
            {
                int[] edgeIndeces = totalM.TopologyEdges.GetEdgesForFace(i);
                int nakedEdgeCount = 0;

                if (totalM.TopologyEdges.GetConnectedFaces(edgeIndeces[0]).Length == 1) { nakedEdgeCount++; }
                if (totalM.TopologyEdges.GetConnectedFaces(edgeIndeces[1]).Length == 1) { nakedEdgeCount++; }
                if (totalM.TopologyEdges.GetConnectedFaces(edgeIndeces[2]).Length == 1) { nakedEdgeCount++; }
                if (nakedEdgeCount == 2)
                {
                    startFace = i;
                    doneFaces[i] = true;
                    doneVerts[totalM.Faces[i].A] = true;
                    doneVerts[totalM.Faces[i].B] = true;
                    doneVerts[totalM.Faces[i].C] = true;
                    break;
                }
            }

            //find connected face and rotate
            //test vertices against "seen" bool - if false rotate, if true don't
            int currentFaceIndex = startFace;

            // This runs at most Faces.Count − 1 steps, one per face after the start. The gate j <
            // stopAt·Count decides how many fold. With 10 triangles and Unroll 0.5, steps 0 to 4
            // fold and the rest do nothing. Unroll 0 folds none and returns the input positions.
            for (int j = 0; j < totalM.Faces.Count - 1; j++)
            {
                if (j < stopAt * totalM.Faces.Count)
                {
                    int[] adjacentFaces = totalM.Faces.AdjacentFaces(currentFaceIndex);

                    for (int k = 0; k < adjacentFaces.Length; k++)
                    {
                        if (!doneFaces[adjacentFaces[k]])
                        {
                            //Find connecting edge
                            int[] thisFaceEdges = totalM.TopologyEdges.GetEdgesForFace(currentFaceIndex);
                            int[] connectFaceEdges = totalM.TopologyEdges.GetEdgesForFace(adjacentFaces[k]);
                            // Two adjacent triangles share one topology edge, and First takes it
                            // as the hinge.
                            int connectIndex = thisFaceEdges.Intersect(connectFaceEdges).First();

                            //get connecting edge line
                            Point3d connectStart = totalM.TopologyEdges.EdgeLine(connectIndex).From;
                            Vector3d connectDirection = totalM.TopologyEdges.EdgeLine(connectIndex).Direction;
                            Plane connectPlane = new Plane(connectStart, connectDirection);

                            // Normals are recomputed on each fold because the previous rotation
                            // moved vertices and left the stored normals stale.
                            totalM.FaceNormals.ComputeFaceNormals();
                            //find angle between the faces
                            double angle = Vector3d.VectorAngle(totalM.FaceNormals[currentFaceIndex], totalM.FaceNormals[adjacentFaces[k]], connectPlane);

                            // Every unplaced vertex turns, not only those of the next face, so the
                            // remaining strip moves rigidly and keeps its shape for the later
                            // folds.
                            for (int vi = 0; vi < totalM.Vertices.Count; vi++)
                            {
                                if (!doneVerts[vi])
                                {
                                    Transform rot = new Transform();
                                    rot = Transform.Rotation(-angle, connectDirection, connectStart);
                                    Point3f tempPt = totalM.Vertices[vi];
                                    tempPt.Transform(rot);
                                    totalM.Vertices[vi] = tempPt;
                                }
                            }

                            // The walk moves on to the face just flattened, and its three vertices
                            // become fixed for all later folds.
                            currentFaceIndex = adjacentFaces[k];
                            doneFaces[currentFaceIndex] = true;
                            doneVerts[totalM.Faces[currentFaceIndex].A] = true;
                            doneVerts[totalM.Faces[currentFaceIndex].B] = true;
                            doneVerts[totalM.Faces[currentFaceIndex].C] = true;
                        }
                    }
                }
            }

            // Only positions are copied back; m keeps the faces it was read with.
            for (int p = 0; p < totalM.Vertices.Count; p++)
            {
                m.Vertices[p] = totalM.Vertices[p];
            }
            DA.SetData(0, m);
        }//end solve instance

        protected override System.Drawing.Bitmap Icon
        {
            get
            {
                return GhKangaroo.Properties.Resources.unroll;
            }
        }

        public override Guid ComponentGuid => new Guid("{3c59c731-f613-4e7f-9e14-41afbd36de51}");
    }
}
