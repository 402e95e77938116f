' Opens a file or starts a program at the given path through the operating system's shell while
' the Launch toggle is True, and reports any failure as text on its single output.
Imports Grasshopper.Kernel

Public Class WF_LaunchApp
    Inherits GH_Component

    Public Sub New()
        MyBase.New("Launch Application", "LaunchApp", "Launch an external application or file", "LunchBox", "Workflow")
    End Sub

    Public Overrides ReadOnly Property ComponentGuid As Guid
        Get
            Return New Guid("{5186d211-40eb-4af0-a2fb-a4fb640f4ca3}")
        End Get
    End Property

    Public Overrides ReadOnly Property Exposure As GH_Exposure
        Get
            Return GH_Exposure.quarternary
        End Get
    End Property

    Protected Overrides ReadOnly Property Internal_Icon_24x24() As System.Drawing.Bitmap
        Get
            Return My.Resources.WF_LaunchApp
        End Get
    End Property

    Protected Overrides Sub RegisterInputParams(pManager As GH_Component.GH_InputParamManager)
        pManager.AddBooleanParameter("Launch Toggle", "Launch", "Set to 'True' to read information from an open Excel file.", GH_ParamAccess.item, False)
        pManager.AddTextParameter("Application Path", "Path", "The file path for the application or file.", GH_ParamAccess.item)
        
    End Sub

    Protected Overrides Sub RegisterOutputParams(pManager As GH_Component.GH_OutputParamManager)
        pManager.Register_GenericParam("Exceptions", "out", "Prints error or success streams.")
    End Sub

    Protected Overrides Sub SolveInstance(DA As IGH_DataAccess)
        'DEFINE INPUTS
        Dim execute As Boolean = True
        Dim Path As String = Nothing
        DA.GetData(0, execute)
        DA.GetData(1, Path)

        'EXECUTE
        If execute = True Then
            Try
                ' This runs on every solve while the toggle stays True, so each recompute starts
                ' another process. A missing or invalid path throws and is caught below.
                Process.Start(Path)
            Catch ex As Exception
                DA.SetData(0, ex.ToString)
            End Try
        End If
    End Sub
End Class
