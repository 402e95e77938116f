/*
 * Replaces the default double-click on a KangarooA component with opening its simulation window,
 * and keeps that window in the component's m_form field. A second double-click while that field is
 * set opens nothing new.
 */
using Grasshopper.Kernel;
using Grasshopper.Kernel.Attributes;
using Grasshopper.GUI.Canvas;
using Grasshopper.GUI;

namespace GhKangaroo
{
  /// <summary>
  /// Component attributes that open the simulation window on double click.
  /// </summary>
  public class KangarooAAttributes : GH_ComponentAttributes
  {
    public KangarooAAttributes(KangarooA owner) : base(owner)
    {

    }

    public override GH_ObjectResponse RespondToMouseDoubleClick(GH_Canvas sender, GH_CanvasMouseEvent e)
    {
      KangarooA _owner = base.Owner as KangarooA;
      if (_owner != null)
      {
        // A window is built only when the owner holds none; if one is already stored, the click is
        // still reported as handled but nothing is shown or brought forward.
        if (_owner.m_form == null)
        {
          _owner.m_form = new GH_ActiveSimulationForm();
          _owner.m_form.KangarooObject = _owner;
          GH_WindowsFormUtil.CenterFormOnCursor(_owner.m_form, true);
          _owner.m_form.Show();
          _owner.m_form.TopMost = true;
        }
        return GH_ObjectResponse.Handled;
      }
      return base.RespondToMouseDoubleClick(sender, e);
    }
  }
}
