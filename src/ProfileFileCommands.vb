' Runs an AutoCAD command that, once a license check passes, asks for a first station and one 3D
' polyline and writes a station and elevation profile of its vertices to a text file. It
' regenerates the request and license codes through the HS3DPL_Pass module and compares the
' license code with the first line of a license file. On a mismatch it shows the request code and
' stores whatever the user types as the new license, which is compared on the next run. Nothing in
' the drawing is modified; the transaction only reads.
Imports System.IO
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.EditorInput
Imports Autodesk.AutoCAD.Geometry
Imports Autodesk.AutoCAD.Runtime

Public Class ProfileFileCommands
    <CommandMethod("HS3DPLtoProfileFile")>
    Public Sub HS3DPLtoProfileFile()
        Dim B As String
        HS3DPL_Pass.GetRequestCode_HS3DPL()
        Produce_License_Code_for_HS3DPL()

        If Directory.Exists("c:\HSPrograms") = False Then Directory.CreateDirectory("c:\HSPrograms")
        Dim FileName_Pass = "C:\HSPrograms\HS3DPLtoProfileFile.txt"
        ' OpenOrCreate lets the first run proceed without a license file. An empty file makes
        ' ReadLine return Nothing, which does not equal the computed code, so control goes to the
        ' prompt branch.
        Dim fs As New FileStream(FileName_Pass, FileMode.OpenOrCreate, FileAccess.Read)
        Dim r As New StreamReader(fs)
        B = r.ReadLine
        r.Close()
        If B = LicenseCode_HS3DPL Then

            'Official Code
            Dim doc As Document = Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument
            Dim db As Database = doc.Database
            Dim edt As Editor = doc.Editor
            Dim NodeCount As Integer = 0
            Dim XYZ_PF(,) As Double
            Using tr As Transaction = db.TransactionManager.StartTransaction()
                Dim bt As BlockTable
                bt = tr.GetObject(db.BlockTableId, OpenMode.ForRead)
                Dim btr As BlockTableRecord
                btr = tr.GetObject(bt(BlockTableRecord.ModelSpace), OpenMode.ForWrite)

                Dim Start_Station As PromptDoubleOptions
                Dim Start_Station_Result As PromptDoubleResult

                Start_Station = New PromptDoubleOptions(vbLf & "  Enter First Station: ")
                Start_Station.DefaultValue = 0.0
                Start_Station_Result = doc.Editor.GetDouble(Start_Station)

                ' Only Cancel ends the command here; any other status continues with Value as
                ' returned.
                If Start_Station_Result.Status = PromptStatus.Cancel Then Return
                Dim Station_Value1 As Double
                Station_Value1 = Start_Station_Result.Value

                Dim typevalue(0) As TypedValue
                Dim selectionResult As PromptSelectionResult
                ' The DXF name POLYLINE matches 3D polylines and old-style 2D polylines alike, so
                ' the Polyline3d type test further down rejects the latter.
                typevalue.SetValue(New TypedValue(DxfCode.Start, "POLYLINE"), 0)
                Dim Filter As SelectionFilter = New SelectionFilter(typevalue)

                selectionResult = doc.Editor.GetSelection(Filter)
                If selectionResult.Status = PromptStatus.OK Then
                    Dim Selset As Autodesk.AutoCAD.EditorInput.SelectionSet
                    Selset = selectionResult.Value
                    ' NodeCount and XYZ_PF are built for a single polyline, so a selection of more
                    ' than one object is refused.
                    If Selset.Count > 1 Then
                        MsgBox("you have to select one 3DPolyLine", MsgBoxStyle.Critical, "Select One 3DPolyLine")
                        Return
                    End If

                    For Each selObject As SelectedObject In Selset

                        If Not IsDBNull(selObject) Then
                            Dim ent As Entity
                            ent = tr.GetObject(selObject.ObjectId, OpenMode.ForRead)
                            If TypeOf (ent) Is Polyline3d Then

                                Dim PL3D1 As Polyline3d
                                Dim Vrt3dID As ObjectId
                                Dim VrtPL3D1 As PolylineVertex3d
                                PL3D1 = TryCast(ent, Polyline3d)
                                Dim Point3d_Node_PL3D1 As Point3dCollection = New Point3dCollection
                                ' Enumerating a Polyline3d yields vertex ObjectIds in drawing
                                ' order, each opened to read its position.
                                For Each Vrt3dID In PL3D1
                                    VrtPL3D1 = tr.GetObject(Vrt3dID, OpenMode.ForRead)
                                    ' Add it to our collection of 3d points
                                    Point3d_Node_PL3D1.Add(VrtPL3D1.Position)
                                    NodeCount = NodeCount + 1
                                Next

                                Dim XYZ_Node_PL3D(NodeCount - 1, 2) As Double
                                Dim Node_Count_1 As Integer
                                For Node_Count_1 = 0 To NodeCount - 1
                                    XYZ_Node_PL3D(Node_Count_1, 0) = Point3d_Node_PL3D1(Node_Count_1).X
                                    XYZ_Node_PL3D(Node_Count_1, 1) = Point3d_Node_PL3D1(Node_Count_1).Y
                                    XYZ_Node_PL3D(Node_Count_1, 2) = Point3d_Node_PL3D1(Node_Count_1).Z
                                Next
                                ' Column 0 holds the horizontal length of the segment ending at
                                ' that vertex, column 1 the running station and column 2 the
                                ' elevation. With a first station of 100 and vertices (0,0,5) and
                                ' (3,4,6), the second row gets length 5, station 105 and elevation
                                ' 6; Z differences do not enter the length.
                                ReDim XYZ_PF(NodeCount - 1, 2)
                                XYZ_PF(0, 0) = 0.0
                                XYZ_PF(0, 1) = Station_Value1
                                XYZ_PF(0, 2) = XYZ_Node_PL3D(0, 2)

                                For Node_Count_1 = 1 To NodeCount - 1
                                    Dim Xdiff As Double = XYZ_Node_PL3D(Node_Count_1, 0) - XYZ_Node_PL3D(Node_Count_1 - 1, 0)
                                    Dim Ydiff As Double = XYZ_Node_PL3D(Node_Count_1, 1) - XYZ_Node_PL3D(Node_Count_1 - 1, 1)
                                    XYZ_PF(Node_Count_1, 0) = Math.Sqrt((Xdiff ^ 2) + (Ydiff ^ 2))
                                    XYZ_PF(Node_Count_1, 1) = XYZ_PF(Node_Count_1 - 1, 1) + XYZ_PF(Node_Count_1, 0)
                                    XYZ_PF(Node_Count_1, 2) = XYZ_Node_PL3D(Node_Count_1, 2)
                                Next

                            Else
                                MsgBox("you have to select one 3DPolyLine", MsgBoxStyle.Critical, "Select One 3DPolyLine")
                                Return
                            End If
                        End If

                    Next

                    Dim myStringX As String
                    Dim myStringZ As String
                    Dim file1 As String
                    If Not Directory.Exists("C:\HSPrograms\Export") Then
                        Directory.CreateDirectory("C:\HSPrograms\Export")
                    End If
                    file1 = "C:\HSPrograms\Export\HS3DPLtoProfileFile.txt"
                    Dim fs1 As FileStream
                    Dim sw1 As StreamWriter

                    fs1 = New FileStream(file1, FileMode.Create, FileAccess.Write)
                    sw1 = New StreamWriter(fs1)
                    Try
                        Dim f1 As Integer = 0
                        ' Every row except the last is written as station, space, elevation, each
                        ' rounded to three decimals and followed by CRLF.
                        For f1 = 0 To NodeCount - 2
                            myStringX = Math.Round(XYZ_PF(f1, 1), 3).ToString
                            myStringZ = Math.Round(XYZ_PF(f1, 2), 3).ToString
                            sw1.Write(myStringX & " " & myStringZ & vbCrLf)
                        Next
                        ' The last station is reduced by 0.0005 before rounding, and this final
                        ' line gets no trailing line break.
                        myStringX = Math.Round(XYZ_PF(NodeCount - 1, 1) - 0.0005, 3).ToString
                        myStringZ = Math.Round(XYZ_PF(NodeCount - 1, 2), 3).ToString
                        sw1.Write(myStringX & " " & myStringZ)
                    Finally
                        ' Closing in Finally flushes and releases the export file even if
                        ' formatting throws partway.
                        sw1.Close()
                    End Try
                    doc.Editor.WriteMessage(vbLf & "  -------------------  HS3DPLtoProfileFile Version 2.0  --------------------  ")
                    doc.Editor.WriteMessage(vbLf & "  -------------------  Developed by Jordan Example  -------------------  ")
                    doc.Editor.WriteMessage(vbLf & "  ----------------------  www.profiletools.example  ---------------------- ")
                    doc.Editor.WriteMessage(vbLf & "  ------data were saved in C:\HSPrograms\Export\HS3DPLtoProfileFile.txt------ ")

                    ' Reached only after the file is written; the early Returns dispose the
                    ' transaction uncommitted, which loses nothing since no drawing object was
                    ' changed.
                    tr.Commit()
                End If

            End Using

        Else
            Dim doc As Document = Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument
            doc.Editor.WriteMessage(vbLf & "  -------------  You don't have correct Licence Code in C:\HSPrograms\HS3DPLtoProfileFile.txt  ------------  ")
            doc.Editor.WriteMessage(vbLf & "  --------------  Please submit Request Code to www.profiletools.example for getting Licence Code --------------  ")
            doc.Editor.WriteMessage(vbLf & "  Request Code:  " & RequestCode_HS3DPL)
            Dim sInNum As PromptResult
            ' The typed text is saved verbatim and overwrites the license file; it is not checked
            ' here, only compared with the computed code when the command runs again.
            sInNum = doc.Editor.GetString(vbLf & "  Enter Licence Code: ")
            Dim FileName1_Pass = "C:\HSPrograms\HS3DPLtoProfileFile.txt"
            Dim fs1 As New FileStream(FileName1_Pass, FileMode.Create, FileAccess.Write)
            Dim W As New StreamWriter(fs1)
            W.Write(sInNum.StringResult)
            W.Close()
        End If



    End Sub

End Class
