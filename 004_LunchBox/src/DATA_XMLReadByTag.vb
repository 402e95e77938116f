' Parses XML text and returns two parallel lists for every element whose name matches the given
' tag: its inner text and its inner markup. SolveInstance loads the text into an XmlDocument with
' external resolution turned off, collects the matching elements in document order and reads both
' values from each one. A parse failure, such as the default empty XML input, is reported as a
' component error and no output is set.
Imports Grasshopper.Kernel
Imports System.Data
Imports System.Xml

Public Class DATA_XMLReadByTag
    Inherits GH_Component

    Public Sub New()
        MyBase.New("Read XML by Tag", "XML", "Read XML data by tag.", "LunchBox", "Data")
    End Sub

    Public Overrides ReadOnly Property Exposure As GH_Exposure
        Get
            Return GH_Exposure.secondary
        End Get
    End Property

    Public Overrides ReadOnly Property ComponentGuid As Guid
        Get
            Return New Guid("{302feaef-a1f1-4089-8b09-4892dc6fce16}")
        End Get
    End Property

    Protected Overrides ReadOnly Property Internal_Icon_24x24() As System.Drawing.Bitmap
        Get
            Return My.Resources.WF_ReadXML
        End Get
    End Property

    Protected Overrides Sub RegisterInputParams(pManager As GH_Component.GH_InputParamManager)
        pManager.AddTextParameter("XML", "XML", "The XML data to parse.", GH_ParamAccess.item, "")
        pManager.AddTextParameter("XML Tag", "Tag", "Tag to search for.", GH_ParamAccess.item, "")
    End Sub

    Protected Overrides Sub RegisterOutputParams(pManager As GH_Component.GH_OutputParamManager)
        pManager.Register_GenericParam("XML InnerText", "InnerText", "Gets concatenated values in the node and all child nodes.")
        pManager.Register_GenericParam("XML Inner XML", "InnerXML", "Gets the markup of the child nodes.")
    End Sub

    Protected Overrides Sub SolveInstance(DA As IGH_DataAccess)
        'IN AND OUTS
        Dim xmlString As String = Nothing
        Dim tagString As String = Nothing
        DA.GetData(0, xmlString)
        DA.GetData(1, tagString)

        'DEFINE
        Try
            'INIT XMLDOCUMENT CLASS
            Dim xmlDoc As XmlDocument = New XmlDocument
            ' With no resolver, external DTDs or entities referenced in the markup are not fetched
            ' while loading.
            xmlDoc.XmlResolver = Nothing

            'FILL DOCUMENT WITH DATA
            xmlDoc.LoadXml(xmlString)

            'CREATE XMLNODELIST OF SPECIFIC TAG
            Dim _nodeList As XmlNodeList = xmlDoc.GetElementsByTagName(tagString)

            'DEFINE GENERIC TYPE LIST
            Dim _innerTextList As New List(Of String)
            Dim _innerXmlList As New List(Of String)

            'LOOP THROUGH NODE LIST
            For Each _node As XmlNode In _nodeList
                'EXTRACT VALUES
                Try
                    ' Each read has its own Try, so a node whose value can't be read is skipped in
                    ' that list only. The two outputs can then differ in length and stop lining up
                    ' by index.
                    _innerTextList.Add(_node.InnerText)
                Catch ex As Exception
                End Try
                Try
                    _innerXmlList.Add(_node.InnerXml)
                Catch ex As Exception

                End Try
            Next

            'OUTPUT
            DA.SetDataList(0, _innerTextList)
            ' Both lists are set even when the tag matches nothing, which gives empty outputs
            ' rather than an error.
            DA.SetDataList(1, _innerXmlList)

        Catch ex As Exception
            AddRuntimeMessage(GH_RuntimeMessageLevel.Error, ex.Message)
        End Try


    End Sub
End Class
