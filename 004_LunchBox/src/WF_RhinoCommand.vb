' Sends a text command to the Rhino command line whenever the Send toggle is True; the component
' has no outputs.
Imports Grasshopper.Kernel
Imports System.Windows.Forms
Imports System

Public Class WF_RhinoCommand
    Inherits GH_Component

    Public Sub New()
        MyBase.New("Rhino Command", "RhCOM", "Sends a command to the Rhino command-line.", "LunchBox", "Workflow")
    End Sub

    Public Overrides ReadOnly Property ComponentGuid As Guid
        Get
            Return New Guid("{3c822206-4de9-484f-9ccb-8bc5b563ccff}")
        End Get
    End Property

    Public Overrides ReadOnly Property Exposure As GH_Exposure
        Get
            Return GH_Exposure.quarternary
        End Get
    End Property

    Protected Overrides ReadOnly Property Internal_Icon_24x24() As System.Drawing.Bitmap
        Get
            Return My.Resources.WF_RhinoCommand
        End Get
    End Property

    Protected Overrides Sub RegisterInputParams(pManager As GH_Component.GH_InputParamManager)
        pManager.AddBooleanParameter("Send Command Toggle", "Send", "Set to 'True' to send a command.", GH_ParamAccess.item, False)
        pManager.AddTextParameter("Command String", "Command", "The command to execute.", GH_ParamAccess.item)
    End Sub

    ''' <summary>
    ''' No outputs are registered, so the success or failure of the command is not reported on the
    ''' canvas.
    ''' </summary>
    Protected Overrides Sub RegisterOutputParams(pManager As GH_Component.GH_OutputParamManager)

    End Sub

    Protected Overrides Sub SolveInstance(DA As IGH_DataAccess)
        'DEFINE VARIABLES
        Dim doCommand As Boolean = True
        Dim commandString As String = Nothing
        DA.GetData(0, doCommand)
        DA.GetData(1, commandString)

        'SEND COMMAND ON TAP
        If doCommand = True Then
            ' This runs on every solve while Send stays True, so each recompute repeats the
            ' command; the True argument echoes the command on the command line.
            Rhino.RhinoApp.RunScript(commandString, True)
        End If
    End Sub
End Class
