' Stand-in for AutoCAD's documents and command line (AutoCAD Civil 3D can't be had here): only the
' members the plug-in calls. The command line is standard output and standard input.
Imports System.Globalization
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.EditorInput

Namespace Autodesk.AutoCAD.ApplicationServices

    Public Class Document
        Public ReadOnly Property Database As Database
        Public ReadOnly Property Editor As Editor

        Friend Sub New(db As Database)
            Database = db
            Editor = New Editor(db)
        End Sub
    End Class

    Public Class DocumentCollection
        Public ReadOnly Property MdiActiveDocument As Document

        ' Opens a drawing file as the active document, as the host does when it starts.
        Public Function Open(fileName As String) As Document
            Dim db As New Database(False, True)
            db.ReadDwgFile(fileName, FileOpenMode.OpenForReadAndWriteNoShare, True, "")
            _MdiActiveDocument = New Document(db)
            Return MdiActiveDocument
        End Function
    End Class

End Namespace

Namespace Autodesk.AutoCAD.ApplicationServices.Core
    Public NotInheritable Class Application
        Public Shared ReadOnly Property DocumentManager As New DocumentCollection
    End Class
End Namespace

Namespace Autodesk.AutoCAD.EditorInput

    Public Enum PromptStatus
        OK
        Cancel
        [Error]
    End Enum

    Public Class KeywordCollection
        Private ReadOnly words As New List(Of (GlobalName As String, LocalName As String, DisplayName As String))

        Public Property [Default] As String

        Public Sub Add(globalName As String)
            Add(globalName, globalName, globalName)
        End Sub

        Public Sub Add(globalName As String, localName As String, displayName As String)
            words.Add((globalName, localName, displayName))
        End Sub

        Public Function GetDisplayString(showNoDefault As Boolean) As String
            Return "[" & String.Join("/", words.Select(Function(k) LastWord(k.DisplayName))) & "]"
        End Function

        Friend Shared Function LastWord(keyword As String) As String
            Return keyword.Split(" "c).Last()
        End Function

        ' The global name of the keyword whose local name's last word is the input, whole or its
        ' capital letters, in any case.
        Friend Function Match(input As String) As String
            Return words.FirstOrDefault(Function(k) input <> "" AndAlso
                (LastWord(k.LocalName).Equals(input, StringComparison.OrdinalIgnoreCase) OrElse
                 New String(LastWord(k.LocalName).Where(Function(c) Char.IsUpper(c)).ToArray()).Equals(input, StringComparison.OrdinalIgnoreCase))).GlobalName
        End Function
    End Class

    Public Class SelectionTextInputEventArgs
        Inherits EventArgs

        Public ReadOnly Property Input As String

        Friend Sub New(input As String)
            Me.Input = input
        End Sub
    End Class

    Public Delegate Sub SelectionTextInputEventHandler(sender As Object, e As SelectionTextInputEventArgs)

    Public Class PromptSelectionOptions
        Public ReadOnly Property Keywords As New KeywordCollection
        Public Property MessageForAdding As String
        Public Property MessageForRemoval As String

        Public Event KeywordInput As SelectionTextInputEventHandler

        Friend Sub OnKeywordInput(keyword As String)
            RaiseEvent KeywordInput(Me, New SelectionTextInputEventArgs(keyword))
        End Sub
    End Class

    Public Class PromptKeywordOptions
        Public ReadOnly Property Keywords As New KeywordCollection
        Public ReadOnly Property Message As String

        Public Sub New(message As String)
            Me.Message = message
        End Sub
    End Class

    Public Class PromptResult
        Public ReadOnly Property Status As PromptStatus
        Public ReadOnly Property StringResult As String

        Friend Sub New(status As PromptStatus, result As String)
            Me.Status = status
            StringResult = result
        End Sub
    End Class

    Public Class SelectionSet
        Private ReadOnly ids As ObjectId()

        Friend Sub New(ids As ObjectId())
            Me.ids = ids
        End Sub

        Public Function GetObjectIds() As ObjectId()
            Return ids
        End Function
    End Class

    Public Class PromptSelectionResult
        Public ReadOnly Property Status As PromptStatus
        Public ReadOnly Property Value As SelectionSet

        Friend Sub New(status As PromptStatus, value As SelectionSet)
            Me.Status = status
            Me.Value = value
        End Sub
    End Class

    Public Class Editor
        Private ReadOnly db As Database

        Friend Sub New(database As Database)
            db = database
        End Sub

        Public Sub WriteMessage(message As String, ParamArray parameter As Object())
            Console.Write(If(parameter.Length = 0, message, String.Format(message, parameter)))
        End Sub

        ' The line typed at a prompt, or Nothing where input ends or the line is Esc.
        Private Shared Function ReadAnswer(prompt As String) As String
            Console.Write(prompt)
            Dim line = Console.ReadLine()?.Trim()
            ' Esc only counts as a line holding the escape character, because standard input
            ' passes no key presses; AutoCAD cancels a prompt on the key itself.
            Return If(line = ChrW(27), Nothing, line)
        End Function

        ' A keyword raises KeywordInput and asks again; any other line holds the handles of the objects
        ' to select.
        Public Function GetSelection(options As PromptSelectionOptions) As PromptSelectionResult
            ' Objects are chosen by typing their hexadecimal handles, split by spaces or commas,
            ' unlike AutoCAD, where they are picked in the drawing. Words that name no live object
            ' are skipped.
            Do
                Dim line = ReadAnswer(options.MessageForAdding & ": ")
                If line Is Nothing Then Return New PromptSelectionResult(PromptStatus.Cancel, Nothing)
                Dim keyword = options.Keywords.Match(line)
                If keyword Is Nothing Then
                    Dim ids As New List(Of ObjectId)
                    For Each word In line.Split({" "c, ","c}, StringSplitOptions.RemoveEmptyEntries)
                        Dim handle As Long
                        Dim obj = If(Long.TryParse(word, NumberStyles.HexNumber, Nothing, handle), db.Find(handle), Nothing)
                        If obj IsNot Nothing AndAlso Not obj.IsErased Then ids.Add(obj.ObjectId)
                    Next
                    Return New PromptSelectionResult(If(ids.Count > 0, PromptStatus.OK, PromptStatus.Error), New SelectionSet(ids.ToArray()))
                End If
                options.OnKeywordInput(keyword)
            Loop
        End Function

        ' Enter takes the default; a line that matches no keyword asks again.
        Public Function GetKeywords(options As PromptKeywordOptions) As PromptResult
            Dim byDefault = options.Keywords.Default
            Do
                Dim line = ReadAnswer($"{options.Message} {options.Keywords.GetDisplayString(True)} <{KeywordCollection.LastWord(byDefault)}>: ")
                If line Is Nothing Then Return New PromptResult(PromptStatus.Cancel, Nothing)
                Dim keyword = If(line = "", byDefault, options.Keywords.Match(line))
                If keyword IsNot Nothing Then Return New PromptResult(PromptStatus.OK, KeywordCollection.LastWord(keyword))
            Loop
        End Function
    End Class

End Namespace
