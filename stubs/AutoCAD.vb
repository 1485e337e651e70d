' Stand-in for AutoCAD, the CAD host that loads this plug-in; not AutoCAD itself. It holds only the members
' the plug-in calls: an in-memory drawing of 3D polylines, and an editor that writes its prompts and messages
' to standard output and reads the user's answers from standard input.
Imports System.Globalization
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.Geometry

Namespace Autodesk.AutoCAD.ApplicationServices
    Public Class Document
        Public ReadOnly Property Database As Database
        Public ReadOnly Property Editor As EditorInput.Editor

        Public Sub New(db As Database)
            Database = db
            Editor = New EditorInput.Editor(db)
        End Sub
    End Class

    Public Class DocumentCollection
        Public Property MdiActiveDocument As Document
    End Class

    Namespace Core
        Public Class Application
            Public Shared ReadOnly Property DocumentManager As New DocumentCollection
        End Class
    End Namespace
End Namespace

Namespace Autodesk.AutoCAD.DatabaseServices
    Public Enum OpenMode
        ForRead
        ForWrite
    End Enum

    Public Enum DxfCode
        Start = 0
    End Enum

    Public Structure ObjectId
        Friend Index As Integer
    End Structure

    Public Class DBObject
    End Class

    Public Class Entity
        Inherits DBObject
        Friend DxfName As String
    End Class

    Public Class Polyline3d
        Inherits Entity
        Implements IEnumerable
        Private ReadOnly Vertices As List(Of ObjectId)

        Public Sub New(vertexIds As List(Of ObjectId))
            Vertices = vertexIds
            DxfName = "POLYLINE"
        End Sub

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return Vertices.GetEnumerator()
        End Function
    End Class

    Public Class PolylineVertex3d
        Inherits DBObject
        Public ReadOnly Property Position As Point3d

        Public Sub New(point As Point3d)
            Position = point
        End Sub
    End Class

    Public Class BlockTableRecord
        Inherits DBObject
        Public Const ModelSpace As String = "*Model_Space"
    End Class

    Public Class BlockTable
        Inherits DBObject
        Default Public ReadOnly Property Item(name As String) As ObjectId
            Get
                ' Every name gives the model-space record here, whereas AutoCAD looks the name up
                ' and throws when the table has no such record.
                Return New ObjectId With {.Index = 1}
            End Get
        End Property
    End Class

    Public Class Database
        Friend ReadOnly Objects As New List(Of DBObject) From {New BlockTable, New BlockTableRecord}
        Public ReadOnly Property BlockTableId As New ObjectId With {.Index = 0}
        Public ReadOnly Property TransactionManager As New TransactionManager(Me)

        Public Function Add(obj As DBObject) As ObjectId
            Objects.Add(obj)
            Return New ObjectId With {.Index = Objects.Count - 1}
        End Function
    End Class

    Public Class TransactionManager
        Private ReadOnly Db As Database

        Friend Sub New(database As Database)
            Db = database
        End Sub

        Public Function StartTransaction() As Transaction
            Return New Transaction(Db)
        End Function
    End Class

    Public Class Transaction
        Implements IDisposable
        Private ReadOnly Db As Database

        Friend Sub New(database As Database)
            Db = database
        End Sub

        ''' <summary>
        ''' The mode is ignored and the stored object itself is returned, whereas AutoCAD opens the
        ''' object read-only or for write as asked and throws when a read-only object is modified.
        ''' </summary>
        Public Function GetObject(id As ObjectId, mode As OpenMode) As DBObject
            Return Db.Objects(id.Index)
        End Function

        Public Sub Commit()
        End Sub

        ''' <summary>
        ''' Commit and Dispose do nothing here, so nothing is ever rolled back, whereas AutoCAD
        ''' aborts an uncommitted transaction on Dispose and undoes its changes.
        ''' </summary>
        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

    Public Structure TypedValue
        Public ReadOnly TypeCode As DxfCode
        Public ReadOnly Value As Object

        Public Sub New(code As DxfCode, val As Object)
            TypeCode = code
            Value = val
        End Sub
    End Structure
End Namespace

Namespace Autodesk.AutoCAD.EditorInput
    Public Enum PromptStatus
        OK
        Cancel
    End Enum

    Public Class PromptResult
        Public Property Status As PromptStatus
        Public Property StringResult As String
    End Class

    Public Class PromptDoubleResult
        Inherits PromptResult
        Public Property Value As Double
    End Class

    Public Class PromptDoubleOptions
        Public ReadOnly Message As String
        Public Property DefaultValue As Double

        Public Sub New(msg As String)
            Message = msg
        End Sub
    End Class

    Public Class SelectedObject
        Public Property ObjectId As ObjectId
    End Class

    Public Class SelectionSet
        Inherits List(Of SelectedObject)
    End Class

    Public Class PromptSelectionResult
        Public Property Status As PromptStatus
        Public Property Value As SelectionSet
    End Class

    Public Class SelectionFilter
        Public ReadOnly Values As TypedValue()

        Public Sub New(filter As TypedValue())
            Values = filter
        End Sub
    End Class

    Public Class Editor
        Private ReadOnly Db As Database

        Friend Sub New(database As Database)
            Db = database
        End Sub

        Public Sub WriteMessage(message As String)
            Console.Write(message)
        End Sub

        Public Function GetString(message As String) As PromptResult
            WriteMessage(message)
            Dim line = Console.ReadLine()
            Return New PromptResult With {.Status = If(line Is Nothing, PromptStatus.Cancel, PromptStatus.OK), .StringResult = line}
        End Function

        ' Empty line: the default value; a number: that value; anything else or end of input: Cancel.
        Public Function GetDouble(options As PromptDoubleOptions) As PromptDoubleResult
            Dim answer = GetString(options.Message & "<" & options.DefaultValue & ">: ").StringResult
            Dim value As Double = options.DefaultValue
            Dim ok = answer = "" OrElse Double.TryParse(answer, NumberStyles.Float, CultureInfo.InvariantCulture, value)
            Return New PromptDoubleResult With {.Status = If(answer IsNot Nothing AndAlso ok, PromptStatus.OK, PromptStatus.Cancel), .Value = value}
        End Function

        ' The user types the numbers (1, 2, ...) of the drawing's entities; only those whose DXF name the filter allows are kept.
        Public Function GetSelection(filter As SelectionFilter) As PromptSelectionResult
            Dim entities = Db.Objects.Select(Function(o, i) New With {.Entity = TryCast(o, Entity), .Index = i}).Where(Function(e) e.Entity IsNot Nothing).ToList()
            ' Only the DxfCode.Start entries of the filter are used here, whereas AutoCAD applies
            ' every code the filter gives.
            Dim names = filter.Values.Where(Function(v) v.TypeCode = DxfCode.Start).Select(Function(v) CStr(v.Value))
            Dim picked As New SelectionSet
            Dim number As Integer
            For Each word In If(GetString(vbLf & "Select objects (entity numbers 1-" & entities.Count & "): ").StringResult, "").Split({" "c, ","c}, StringSplitOptions.RemoveEmptyEntries)
                If Integer.TryParse(word, number) AndAlso number >= 1 AndAlso number <= entities.Count AndAlso names.Contains(entities(number - 1).Entity.DxfName, StringComparer.OrdinalIgnoreCase) Then
                    picked.Add(New SelectedObject With {.ObjectId = New ObjectId With {.Index = entities(number - 1).Index}})
                End If
            Next
            Return New PromptSelectionResult With {.Status = If(picked.Count > 0, PromptStatus.OK, PromptStatus.Cancel), .Value = picked}
        End Function
    End Class
End Namespace

Namespace Autodesk.AutoCAD.Geometry
    Public Structure Point3d
        Public ReadOnly X, Y, Z As Double

        Public Sub New(xValue As Double, yValue As Double, zValue As Double)
            X = xValue
            Y = yValue
            Z = zValue
        End Sub
    End Structure

    Public Class Point3dCollection
        Inherits List(Of Point3d)
    End Class
End Namespace

Namespace Autodesk.AutoCAD.Runtime
    <AttributeUsage(AttributeTargets.Method)>
    Public Class CommandMethodAttribute
        Inherits Attribute
        Public ReadOnly Property GlobalName As String

        Public Sub New(name As String)
            GlobalName = name
        End Sub
    End Class
End Namespace
