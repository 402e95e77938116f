/*
 * Re-runs this component on a Windows Forms timer so a Kangaroo simulation keeps stepping, and
 * passes the Reset input straight to the output. The Tick handler is attached once, while inputs
 * are registered. SolveInstance then switches the timer on or off from Play and stores Rate in
 * delaytime. The handler reads delaytime to space out ExpireSolution calls, and each call re-runs
 * SolveInstance and everything downstream of the Reset output.
 */
using System;
using System.Windows.Forms;
using Grasshopper.Kernel;
using Rhino.Geometry;

namespace GhKangaroo
{
    public class KTimer : GH_Component
    {
        //for iterating the loop
        private int myTickCount = 0;
        //define my Timer
        Timer myTimer = new Timer();
        //to set the ticking in milliseconds.So the more you reduce the value,the faster the timer runs
        int delaytime = 10;

        public KTimer() : base("TimerControl", "TimerControl", "Play,Pause and Reset the simulation", "Extra", "Kangaroo") { }

        public override GH_Exposure Exposure => GH_Exposure.hidden;

        public override Guid ComponentGuid => new Guid("2b20a1d6-453d-475a-b870-e88a8c4c3200");

        protected override System.Drawing.Bitmap Icon
        {
            get
            {
                return Properties.Resources.stopwatch;
            }
        }
        
        //register input parameters
        protected override void RegisterInputParams(GH_Component.GH_InputParamManager pManager)
        {
            pManager.AddBooleanParameter("Reset", "Reset", "Reset the Simulation", GH_ParamAccess.item , true);
            pManager.AddBooleanParameter("Play", "Play", "Input a Boolean value (True/False) to start the Timer", GH_ParamAccess.item , false );
            pManager.Register_IntegerParam("Timer Rate", "Rate", "Time interval (ms) to wait after the solution has been expired", 0);
            // Subscribed only here, so after the catch block below detaches the handler, toggling
            // Play does not reattach it.
            myTimer.Tick += new EventHandler(TimerEventProcessor);
            
        }
        //register output parameters
        protected override void RegisterOutputParams(GH_Component.GH_OutputParamManager pManager)
        {
            pManager.AddBooleanParameter("Reset", "Reset", "Connect this to the Reset input of the main Kangaroo component", GH_ParamAccess.item);
        }
        
        protected override void SolveInstance(IGH_DataAccess DA)
        {
            bool reset = true;
            DA.GetData(0, ref reset);

            bool play = false;
            DA.GetData(1, ref play);
            myTimer.Enabled = play;

            DA.GetData(2, ref delaytime);

            DA.SetData(0, reset);
        }
        private void TimerEventProcessor(Object myObject, EventArgs myEventArgs)
        {
            try
            {
                
                myTimer.Enabled = false;

                // Ticks arrive at the timer's own Interval, which is never set here, and only
                // ticks past myTickCount re-solve. For example, with delaytime 10 and TickCount
                // 5000, myTickCount becomes 5010 and ticks up to 5010 do nothing.
                if (Environment.TickCount > myTickCount)
                {
                    myTickCount = Environment.TickCount+delaytime; //the next iteration runs no sooner than delaytime milliseconds from now
                        this.ExpireSolution(true);
                    
                }

                myTimer.Enabled = true;// without this, the function will only run once
            }
            catch (Exception err)
            {
                // Detaching the handler and stopping the timer keeps one failure from showing a
                // message box on every later tick.
                myTimer.Tick -= new EventHandler(TimerEventProcessor);
                myTimer.Enabled = false;
                MessageBox.Show("Error in Kangaroo timer\n" + err.ToString(), "Error in Kangaroo timer");
            }
        }
    }
}
