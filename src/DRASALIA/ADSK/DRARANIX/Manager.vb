' Gives shared access to the active AutoCAD document, editor and database, the active Civil
' document, and an icon loaded from an embedded resource. Each property is evaluated on every
' read, so it follows whichever document is currently active.
Imports System.Drawing
Imports System.IO
Imports System.Reflection
Imports Autodesk.AutoCAD.ApplicationServices.Core
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.EditorInput
Imports Autodesk.AutoCAD.Runtime
Imports Autodesk.Civil
Imports Autodesk.Civil.ApplicationServices
Imports Autodesk.Civil.DatabaseServices

Namespace DRASALIA.ADSK.DRARANIX
Public Class Manager

    Public Shared ReadOnly Property AcadDoc As Autodesk.AutoCAD.ApplicationServices.Document
        Get
            ' This is Nothing when no document is open, and the Editor and Database properties
            ' below then throw.
            Return Application.DocumentManager.MdiActiveDocument
        End Get
    End Property

    Public Shared ReadOnly Property AcadEditor As Editor
        Get
            Return Application.DocumentManager.MdiActiveDocument.Editor
        End Get
    End Property

    Public Shared ReadOnly Property AcadDatabase As Database
        Get
            Return Application.DocumentManager.MdiActiveDocument.Database
        End Get
    End Property

    Public Shared ReadOnly Property CivilDoc As CivilDocument
        Get
            Return CivilApplication.ActiveDocument
        End Get
    End Property


    Public Shared ReadOnly Property Icon As Bitmap
        Get
            ' Create a stream to store the image
            ' Specify embedded resource during runtime
            Using stream As Stream = Assembly.GetExecutingAssembly().GetManifestResourceStream("ExportPipeNetworkSolids.PipeNetwork_16x16.png")
                ' The manifest resource name must match exactly. When no resource matches, Nothing
                ' is returned instead of an icon.
                If stream IsNot Nothing Then
                    ' A Bitmap read from a stream needs that stream for its whole life, so a copy
                    ' that does not is returned.
                    Using image As New Bitmap(stream)
                        Return New Bitmap(image)
                    End Using
                Else
                    Return Nothing
                End If
            End Using
        End Get
    End Property

End Class
End Namespace
