' Serializes a DataSet that arrives as a generic Grasshopper value into XML text, and also saves
' it to a file when the Write toggle is True. SolveInstance unwraps the DataSet from its GH_Goo
' wrapper and parses the DataSet's XML into an XmlDocument, which is used for saving. The output
' is the XML string read straight from the DataSet. Any failure in unwrapping, parsing or saving
' is reported as a component error and leaves the output unset.
Imports GH_IO.Serialization
Imports Grasshopper.Kernel
Imports Newtonsoft.Json
Imports System
Imports System.Data
Imports System.Xml

Public Class DATA_JsonWrite
    Inherits GH_Component

    Public Sub New()
        MyBase.New("Create XML", "XML", "Create XML from a DataSet", "LunchBox", "Data")
    End Sub

    Public Overrides ReadOnly Property Exposure As Grasshopper.Kernel.GH_Exposure
        Get
            Return GH_Exposure.secondary
        End Get
    End Property

    Public Overrides ReadOnly Property ComponentGuid As Guid
        Get
            ' The GUID identifies the component in saved definitions, so changing it breaks files
            ' that already use this component.
            Return New Guid("{537d4d9a-a8a8-4aa1-87fa-2aedbd07e6bd}")
        End Get
    End Property

    Protected Overrides ReadOnly Property Internal_Icon_24x24() As System.Drawing.Bitmap
        Get
            Return My.Resources.WF_CreateXML
        End Get
    End Property

    Protected Overrides Sub RegisterInputParams(pManager As GH_Component.GH_InputParamManager)
        pManager.AddBooleanParameter("Write XML", "Write", "Boolean value to write the XML file.", GH_ParamAccess.item, False)
        pManager.AddTextParameter("File Path", "Path", "Path to save the XML file.", GH_ParamAccess.item, "")
        pManager.AddGenericParameter("DataSet", "DataSet", "The DataSet to serialize as XML", GH_ParamAccess.item)
    End Sub

    Protected Overrides Sub RegisterOutputParams(pManager As GH_Component.GH_OutputParamManager)
        pManager.Register_GenericParam("XML", "XML", "XML as text.")
    End Sub

    Protected Overrides Sub SolveInstance(DA As Grasshopper.Kernel.IGH_DataAccess)
        'IN AND OUTS
        Dim write As Boolean = False
        Dim filepath As String = Nothing
        Dim ds As Object = Nothing
        DA.GetData(0, write)
        DA.GetData(1, filepath)
        DA.GetData(2, ds)

        Try
            'CAST Object AS DataSet
            Dim GenericDataSet As DataSet = TryCast(TryCast(ds, Grasshopper.Kernel.Types.GH_Goo(Of Object)).Value, DataSet)

            'CREATE EMPTY XMLDOC
            Dim xmlDoc As XmlDocument = New XmlDocument

            'LOAD XML STRING TO XMLDOC
            xmlDoc.LoadXml(GenericDataSet.GetXml)

            'SAVE XML
            Dim xmlString As String = GenericDataSet.GetXml

            'WRITE TO XML FILE IF TRUE
            If write = True Then
                'SAVE XML TO LOCATION
                xmlDoc.Save(filepath)
            End If

            'OUTPUT XML
            DA.SetData(0, xmlString)

        Catch ex As Exception
            ' If Write is True and Path is empty, Save throws before SetData runs, so the XML
            ' output stays empty and this message appears instead.
            AddRuntimeMessage(GH_RuntimeMessageLevel.Error, ex.Message)
        End Try


    End Sub
End Class
