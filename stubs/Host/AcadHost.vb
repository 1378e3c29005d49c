' Stand-in for AutoCAD's command line (AutoCAD Civil 3D can't be had here): opens a drawing, loads a
' plug-in as NETLOAD does, then runs the commands typed at "Command:". QSAVE saves the drawing.
Imports System.IO
Imports System.Reflection
Imports Autodesk.AutoCAD.ApplicationServices.Core
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.Runtime

Public Module AcadHost

    ' Usage: AcadHost drawing.dwg plugin.dll
    <STAThread>
    Public Sub Main(args As String())
        Dim doc = Application.DocumentManager.Open(Path.GetFullPath(args(0)))
        ' Resolves the plug-in's own dependencies from its folder, whatever version is asked for.
        Dim folder = Path.GetDirectoryName(Path.GetFullPath(args(1)))
        AddHandler AppDomain.CurrentDomain.AssemblyResolve,
            Function(sender, e)
                Dim file = Path.Combine(folder, New AssemblyName(e.Name).Name & ".dll")
                Return If(IO.File.Exists(file), Assembly.LoadFrom(file), Nothing)
            End Function
        Dim commands As New Dictionary(Of String, MethodInfo)(StringComparer.OrdinalIgnoreCase)
        For Each type In Assembly.LoadFrom(args(1)).GetTypes()
            For Each method In type.GetMethods()
                Dim command = method.GetCustomAttribute(Of CommandMethodAttribute)()
                If command IsNot Nothing Then commands(command.GlobalName) = method
            Next
        Next
        Do
            Console.Write(vbLf & "Command: ")
            Dim name = Console.ReadLine()?.Trim()
            If name Is Nothing Then Exit Do
            If name.Equals("QSAVE", StringComparison.OrdinalIgnoreCase) Then
                doc.Database.SaveAs(doc.Database.Filename, True, DwgVersion.Newest, Nothing)
            ElseIf commands.ContainsKey(name) Then
                Try
                    commands(name).Invoke(If(commands(name).IsStatic, Nothing, Activator.CreateInstance(commands(name).DeclaringType)), Nothing)
                Catch ex As TargetInvocationException
                    Console.WriteLine(vbLf & "Error: " & ex.InnerException.Message)
                End Try
            ElseIf name <> "" Then
                Console.WriteLine($"Unknown command ""{name.ToUpper()}"".")
            End If
        Loop
    End Sub

End Module
