' Collects the Rhino objects on each named layer of the active document and outputs their
' geometry, names, ids and user-string values as parallel data trees. The outer loop uses the
' input index i as the branch number. Geometry, names and ids for the i-th layer share branch {i},
' while user-string values get one sub-branch {i;counter} per object. Everything happens only
' while the toggle is True, and any exception is reported as a component error with no output set.
Imports GH_IO.Serialization
Imports Grasshopper
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Data
Imports Grasshopper.Kernel.Types
Imports Rhino
Imports Rhino.DocObjects
Imports Rhino.Geometry
Imports System
Imports System.Collections.Generic
Imports System.Drawing
Imports System.Windows.Forms
Imports System.Xml.Serialization

Public Class WF_LayerReference
    Inherits GH_Component

    Public Sub New()
        MyBase.New("Layer Reference", "Layer Ref", "Reference geometry on layers with GUIDs and Names.", "LunchBox", "Workflow")
    End Sub

    Public Overrides ReadOnly Property Exposure As GH_Exposure
        Get
            Return GH_Exposure.primary
        End Get
    End Property

    Public Overrides ReadOnly Property ComponentGuid As Guid
        Get
            Return New Guid("{d1d89898-a64a-4ec4-89bb-b7148f699040}")
        End Get
    End Property

    Protected Overrides ReadOnly Property Internal_Icon_24x24() As System.Drawing.Bitmap
        Get
            Return My.Resources.WF_LayerRef
        End Get
    End Property

    Protected Overrides Sub RegisterInputParams(pManager As GH_Component.GH_InputParamManager)
        pManager.AddBooleanParameter("Reference Toggle", "Toggle", "Toggle for referencing objects by layer.", GH_ParamAccess.item)
        pManager.AddTextParameter("Layer Name", "Layer", "The name of the layer to reference.", GH_ParamAccess.list)
    End Sub

    Protected Overrides Sub RegisterOutputParams(pManager As GH_Component.GH_OutputParamManager)
        pManager.Register_GenericParam("Geometry", "Geo", "Geometry on the Layer")
        pManager.Register_GenericParam("Name", "Name", "Name of the Geometry")
        pManager.Register_GenericParam("User Strings", "UserStrings", "User Strings assigned to the object.")
        pManager.Register_GenericParam("GUID", "ID", "The geometry GUID.")
    End Sub

    Protected Overrides Sub SolveInstance(DA As IGH_DataAccess)
        'INPUTS
        Dim toggle As Boolean = False
        Dim layerNames As New List(Of String)
        DA.GetData(0, toggle)
        DA.GetDataList(1, layerNames)

        'Get Active Doc
        Dim rhinoDoc As RhinoDoc = Rhino.RhinoDoc.ActiveDoc

        'Run FindByLayer
        If toggle Then
            Try

                'INIT
                Dim geo As New DataTree(Of GeometryBase)
                Dim geoId As New DataTree(Of String)
                Dim geoName As New DataTree(Of String)
                Dim geoUserStrings As New DataTree(Of String)

                ' Branch numbers follow the input position, not the count of layers found. With
                ' layers A, Missing and B, the outputs have branches {0} and {2} and no branch
                ' {1}.
                For i As Integer = 0 To layerNames.Count - 1

                    'USED FOR REFERENCE IN GH TO IDENTIFY WHICH LIST WE ARE IN WHEN EXPLODING THE INFORMATION
                    Dim pathString As String = "{" + CStr(i) + "}"
                    Dim path As New GH_Path
                    ' This gives the same path as New GH_Path(i), built from its text form.
                    path.FromString(pathString)

                    Dim layer As String = layerNames(i)

                    'Get Layer Index
                    Dim layerIndex As Integer = rhinoDoc.Layers.Find(layer, True)

                    'If LayerIndex is > -1 (if the layer exist, the loop continues)
                    If layerIndex >= 0 Then

                        'Get Layer object
                        Dim currentLayer As Rhino.DocObjects.Layer = rhinoDoc.Layers(layerIndex)

                        'Find Objects
                        Dim rhinoObjs As RhinoObject() = rhinoDoc.Objects.FindByLayer(currentLayer)

                        'Use array to define objects on layer
                        If rhinoObjs Is Nothing Then
                            ' A Nothing result skips the layer without adding any branch for it.
                            Continue For
                        End If

                        'Loop through all objects on layer
                        Dim counter As Integer = 0 'For Counter Tree

                        ' counter is the object's position on the layer, so the third object on
                        ' input layer 0 gets user-string branch {0;2}.
                        For Each rhinoObj As RhinoObject In rhinoObjs
                            'CREATES PATH STRINGS TO CONTROL CHILD LIST VS MAIN LIST
                            Dim childPathString As String = "{" + CStr(i) + ";" + CStr(counter) + "}"

                            'READ OBJECT INFORMATION AND STORE AS VARIABLES
                            Dim id As String = rhinoObj.Id.ToString()
                            Dim name As String = rhinoObj.Name

                            'GET OBJECT USERSTRINGS
                            If rhinoObj.Attributes.UserStringCount > 0 Then
                                ' A NameValueCollection can hold several values under one key.
                                ' Every value is added, but the keys themselves are not output.
                                Dim keyValPairs As System.Collections.Specialized.NameValueCollection = rhinoObj.Attributes.GetUserStrings
                                Dim keyValPairsPath As New GH_Path
                                ' There is one path per object, so all its values land in the same
                                ' sub-branch, in the order AllKeys gives.
                                keyValPairsPath.FromString(childPathString)
                                For Each KeyString As String In keyValPairs.AllKeys
                                    For Each ValueString As String In keyValPairs.GetValues(KeyString)
                                        'ADD USER STRINGS TO DATATREE
                                        geoUserStrings.Add(ValueString, keyValPairsPath)
                                    Next
                                Next
                            Else
                                ' Objects without user strings still get a Nothing item at
                                ' {i;counter}. This keeps one sub-branch per object, lined up with
                                ' the object's position in the geometry branch.
                                geoUserStrings.Add(Nothing, New GH_Path(i, counter))
                            End If

                            ' Geometry, ids and names go into the flat branch {i} in the same
                            ' order, so index k in each tree refers to the same object.
                            geo.Add(rhinoObj.Geometry, path)
                            geoId.Add(id, path)
                            geoName.Add(name, path)

                            counter += 1
                        Next
                    End If
                Next

                'DA OUTPUT
                DA.SetDataTree(0, geo)
                ' The output order matches RegisterOutputParams: geometry, name, user strings, id.
                DA.SetDataTree(1, geoName)
                DA.SetDataTree(2, geoUserStrings)
                DA.SetDataTree(3, geoId)

            Catch ex As Exception

                ' Only the message is reported; trees partly built before the failure are dropped
                ' because no SetDataTree call runs.
                AddRuntimeMessage(GH_RuntimeMessageLevel.Error, ex.Message) 'For Errors

            End Try
        End If
    End Sub
End Class
