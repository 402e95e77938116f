/*
 * Splits a mesh into strips of faces and outputs each strip as a separate mesh. A strip starts at
 * the lowest-index face not yet taken. It grows across any neighbour that shares a strip face's AB
 * or CD edge in reverse, where the shared edge is the neighbour's AB or CD edge, so strips run
 * across opposite sides of quads. Growth repeats over the faces already in the strip until a full
 * pass adds none. A shared done array stops any face from entering two strips.
 */
using System;
using System.Collections.Generic;
using Grasshopper.Kernel;
using Rhino.Geometry;
using Grasshopper;
using Grasshopper.Kernel.Data;
using Grasshopper.Kernel.Types;
using Kangaroo;
using System.Drawing;

namespace GhKangaroo
{
    public class Stripper : GH_Component
    {


        public Stripper()
            : base("Stripper", "Stripper",  "Divide a mesh into strips", "Kangaroo", "Mesh")
        {
        }



        protected override void RegisterInputParams(GH_Component.GH_InputParamManager pManager)
        {
            pManager.AddMeshParameter("Mesh", "M", "Input Mesh", GH_ParamAccess.item);
        }


        protected override void RegisterOutputParams(GH_Component.GH_OutputParamManager pManager)
        {


            pManager.Register_MeshParam("Strips", "S", "List of Mesh Strips", GH_ParamAccess.list);
        }



        protected override void SolveInstance(IGH_DataAccess DA)
        {
            Mesh m = null;
            DA.GetData(0, ref m);

            List<Mesh> outMeshes = new List<Mesh>();

            // Indexed by face of the input mesh and shared by all strips, so a face taken by one
            // strip is skipped by every later one.
            bool[] done = new bool[m.Faces.Count];

            // ss counts faces placed into strips and ends the loop once all are placed; outC caps
            // the number of strips at the face count.
            for (int ss = 0, outC = 0; ss<m.Faces.Count && outC < m.Faces.Count; outC++)
            {
                
                //find first not done
                int first = 0;
                for (first = 0; first < m.Faces.Count; first++)
                {
                    if (!done[first])
                    {
                        break;
                    }
                }

                Mesh outMesh = new Mesh();
                List<int> thisQueue = new List<int>();
               
                // Each strip starts with a copy of all input vertices so face indices can be added
                // unchanged; the vertices it does not use are culled when the strip is finished.
                outMesh.Vertices.AddVertices(m.Vertices);
                outMesh.Faces.AddFace(m.Faces[first]);
                thisQueue.Add(first);
                done[first] = true;
                ss++;
                
                // thisQueue[k] holds the input-mesh index of strip face k, and mDone[k] records
                // whether that face's neighbours have been examined; both lists grow in step with
                // outMesh.Faces.
                List<bool> mDone = new List<bool>();
                mDone.Add(false);

                bool isFinished = false;

                while (!isFinished)
                {
                    bool somethingFound = false;

                    // Faces.Count is read again on each iteration, so faces appended during this
                    // pass are also examined in the same pass.
                    for (int mm = 0; mm < outMesh.Faces.Count; mm++)
                    {
                       
                        
                            if (!mDone[mm])
                            {
                                int[] adjs = m.Faces.AdjacentFaces(thisQueue[mm]);
                                for (int aa = 0; aa < adjs.Length; aa++)
                                {
                                    if (!done[adjs[aa]])
                                    {
                                        int m1 = outMesh.Faces[mm].A;
                                        int m2 = outMesh.Faces[mm].B;
                                        int m3 = outMesh.Faces[mm].C;
                                        int m4 = outMesh.Faces[mm].D;
                                        int a1 = m.Faces[adjs[aa]].A;
                                        int a2 = m.Faces[adjs[aa]].B;
                                        int a3 = m.Faces[adjs[aa]].C;
                                        int a4 = m.Faces[adjs[aa]].D;

                                        // Each test pairs an edge of the strip face with an edge
                                        // of the neighbour traversed backwards, as in a
                                        // consistently oriented mesh. Example: strip face
                                        // (0,1,5,4) and neighbour (4,5,9,8) give m3=5=a2 and
                                        // m4=4=a1, so the neighbour joins across the strip face's
                                        // CD edge.
                                        if (
                                            (m1 == a2 && m2 == a1) ||
                                            (m3 == a4 && m4 == a3) ||
                                            (m3 == a2 && m4 == a1) ||
                                            (m2 == a3 && m1 == a4)
                                            )
                                        {

                                            outMesh.Faces.AddFace(m.Faces[adjs[aa]]);
                                            thisQueue.Add(adjs[aa]);
                                            mDone.Add(false);
                                            done[adjs[aa]] = true;
                                            ss++;
                                            somethingFound = true;
                                            
                                        }
                                    }
                                }
                                // The face is marked after all its neighbours are checked, so
                                // later passes do not examine it again.
                                mDone[mm] = true;
                            }
                    }


                    // A whole pass with no new face means the strip cannot grow, so it is culled
                    // and stored and the outer loop seeds the next one.
                    if (!somethingFound)
                    {
                        isFinished = true;
                        outMesh.Vertices.CullUnused();
                        outMeshes.Add(outMesh);
                    }
                }
            }

            DA.SetDataList(0, outMeshes);
        }
        protected override Bitmap Icon
        {         
            get
            {
                // The bitmap returned depends only on the text form of the Grasshopper prudery
                // setting.
                if (Grasshopper.CentralSettings.PruderyLevel.ToString() == "None")
                return GhKangaroo.Properties.Resources.stripper2;

                else return GhKangaroo.Properties.Resources.strip;
            }
        }
        public override Guid ComponentGuid
        {  
            get { return new Guid("{ff7bf55b-0726-4108-8c66-0e741eeae247}"); }
        }
    }
}
