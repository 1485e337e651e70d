' Stand-in for AutoCAD's host part: it loads the plug-in's assembly, puts the drawing file's 3D polylines
' (one a line, vertices x,y,z separated by spaces) into the active document and runs the command named.
' Usage: stubs.exe <plug-in.dll> <command> <drawing.txt>
Imports System.Globalization
Imports System.Reflection
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.Geometry
Imports Autodesk.AutoCAD.Runtime

Public Module Host
    Public Function Main(args As String()) As Integer
        Dim db As New Database
        For Each line In File.ReadAllLines(args(2))
            Dim vertices = line.Split({" "c}, StringSplitOptions.RemoveEmptyEntries).Select(
                Function(v) v.Split(","c).Select(Function(n) Double.Parse(n, CultureInfo.InvariantCulture)).ToArray()).
                Select(Function(p) db.Add(New PolylineVertex3d(New Point3d(p(0), p(1), p(2))))).ToList()
            If vertices.Count > 0 Then db.Add(New Polyline3d(vertices))
        Next
        Core.Application.DocumentManager.MdiActiveDocument = New Document(db)
        For Each type In Assembly.LoadFrom(args(0)).GetExportedTypes()
            For Each method In type.GetMethods()
                Dim command = method.GetCustomAttribute(Of CommandMethodAttribute)()
                If command IsNot Nothing AndAlso command.GlobalName = args(1) Then
                    method.Invoke(Activator.CreateInstance(type), Nothing)
                    Console.WriteLine()
                    Return 0
                End If
            Next
        Next
        Console.Error.WriteLine("Unknown command: " & args(1))
        Return 1
    End Function
End Module
