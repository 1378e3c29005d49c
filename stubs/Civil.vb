' Stand-in for Civil 3D's pipe networks (AutoCAD Civil 3D can't be had here): only the members the
' plug-in calls. Every value is read from the drawing as written; parts name their network, and pipes
' their start and end structures, by handle.
Imports System.Globalization
Imports Autodesk.AutoCAD.ApplicationServices.Core
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.Geometry
Imports Autodesk.Civil.DatabaseServices

Namespace Autodesk.Civil.ApplicationServices

    Public NotInheritable Class CivilApplication
        Public Shared ReadOnly Property ActiveDocument As CivilDocument
            Get
                Return New CivilDocument(Application.DocumentManager.MdiActiveDocument.Database)
            End Get
        End Property
    End Class

    Public Class CivilDocument
        Private ReadOnly db As Database

        Friend Sub New(database As Database)
            db = database
        End Sub

        ' The networks of the drawing, in file order.
        Public Function GetPipeNetworkIds() As ObjectIdCollection
            Return New ObjectIdCollection(db.Objects.OfType(Of Network).Where(Function(n) Not n.IsErased).Select(Function(n) n.ObjectId))
        End Function
    End Class

End Namespace

Namespace Autodesk.Civil.DatabaseServices

    Public Class Network
        Inherits Entity

        Public ReadOnly Property Name As String
            Get
                Return Text("Name")
            End Get
        End Property

        Public Function GetPipeIds() As ObjectIdCollection
            Return Parts(Of Pipe)()
        End Function

        Public Function GetStructureIds() As ObjectIdCollection
            Return Parts(Of [Structure])()
        End Function

        Private Function Parts(Of T As Part)() As ObjectIdCollection
            Return New ObjectIdCollection(Db.Objects.OfType(Of T).Where(Function(p) Not p.IsErased AndAlso p.Ref("Network").Equals(ObjectId)).Select(Function(p) p.ObjectId))
        End Function
    End Class

    Public Class Part
        Inherits Entity

        Public ReadOnly Property Name As String
            Get
                Return Text("Name")
            End Get
        End Property

        Public ReadOnly Property StyleName As String
            Get
                Return Text("StyleName")
            End Get
        End Property

        Public ReadOnly Property NetworkName As String
            Get
                Return If(TryCast(Ref("Network").Target, Network)?.Name, "")
            End Get
        End Property

        Public ReadOnly Property RefAlignmentId As ObjectId
            Get
                Return Ref("RefAlignment")
            End Get
        End Property

        ' A new solid outside the drawing, of the body volume the drawing gives (0 where none is
        ' given, as for a part whose catalogue is missing).
        Public ReadOnly Property Solid3dBody As Solid3d
            Get
                Dim solid As New Solid3d
                solid.Data("Volume") = If(Data.ContainsKey("Volume"), Data("Volume"), 0)
                Return solid
            End Get
        End Property

        Friend Function Point(name As String) As Point3d
            Dim xyz = Text(name).Split(","c).Select(Function(v) Double.Parse(v, CultureInfo.InvariantCulture)).ToArray()
            Return New Point3d(xyz(0), xyz(1), xyz(2))
        End Function
    End Class

    Public Class Pipe
        Inherits Part

        Public Function InnerDiameterOrWidth() As Double
            Return Num("InnerDiameterOrWidth")
        End Function

        Public Function StartStation() As Double
            Return Num("StartStation")
        End Function

        Public Function EndStation() As Double
            Return Num("EndStation")
        End Function

        Public Function Slope() As Double
            Return Num("Slope")
        End Function

        Public Function StartStructureId() As ObjectId
            Return Ref("StartStructure")
        End Function

        Public Function EndStructureId() As ObjectId
            Return Ref("EndStructure")
        End Function

        Public Function StartPoint() As Point3d
            Return Point("StartPoint")
        End Function

        Public Function EndPoint() As Point3d
            Return Point("EndPoint")
        End Function

        Public Function Length2D() As Double
            ' This is read as stored, so it can disagree with StartPoint and EndPoint, whereas
            ' Civil 3D works the length out from the pipe's own geometry.
            Return Num("Length2D")
        End Function

        Public Function Length3D() As Double
            Return Num("Length3D")
        End Function

        Public Function MinimumCover() As Double
            Return Num("MinimumCover")
        End Function

        Public Function MaximumCover() As Double
            Return Num("MaximumCover")
        End Function

    End Class

    Public Class [Structure]
        Inherits Part

        Public Function Station() As Double
            Return Num("Station")
        End Function

        Public Function Northing() As Double
            Return Num("Northing")
        End Function

        Public Function Easting() As Double
            Return Num("Easting")
        End Function

        Public Function RimElevation() As Double
            Return Num("RimElevation")
        End Function

        Public Function SumpElevation() As Double
            Return Num("SumpElevation")
        End Function

        Public Function RimToSumpHeight() As Double
            ' This is read as stored rather than worked out, so it need not equal RimElevation
            ' minus SumpElevation, as it does in Civil 3D.
            Return Num("RimToSumpHeight")
        End Function

    End Class

End Namespace
