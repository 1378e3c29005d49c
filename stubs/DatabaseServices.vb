' Stand-in for AutoCAD's drawing database (AutoCAD Civil 3D can't be had here): only the members the
' plug-in calls. A drawing file is plain XML: one element per object, named for its class, with its
' handle and values as attributes. Handles 1 to 3 belong to the block table, model space and layer table.
Imports System.Globalization
Imports Autodesk.AutoCAD.Runtime

Namespace Autodesk.AutoCAD.DatabaseServices

    Public Enum OpenMode
        ForRead
        ForWrite
    End Enum

    Public Enum FileOpenMode
        OpenForReadAndReadShare
        OpenForReadAndWriteNoShare
    End Enum

    Public Enum DwgVersion
        Newest
    End Enum

    Public Enum DuplicateRecordCloning
        Ignore
    End Enum

    Public Class IdMapping
    End Class

    Public Class SecurityParameters
    End Class

    Public Structure Handle
        Public ReadOnly Property Value As Long

        Public Sub New(value As Long)
            Me.Value = value
        End Sub

        Public Overrides Function ToString() As String
            Return Value.ToString("X")
        End Function
    End Structure

    Public Structure ObjectId
        Public ReadOnly Property Database As Database
        Public ReadOnly Property Handle As Handle

        Friend Sub New(db As Database, handle As Long)
            Database = db
            Me.Handle = New Handle(handle)
        End Sub

        Public Shared ReadOnly Property Null As ObjectId
            Get
                Return New ObjectId()
            End Get
        End Property

        Public ReadOnly Property IsNull As Boolean
            Get
                Return Database Is Nothing
            End Get
        End Property

        ' The object itself, or Nothing where the id names none.
        Friend ReadOnly Property Target As DBObject
            Get
                Return Database?.Find(Handle.Value)
            End Get
        End Property

        Public ReadOnly Property IsErased As Boolean
            Get
                Return Target IsNot Nothing AndAlso Target.IsErased
            End Get
        End Property

        Public ReadOnly Property ObjectClass As RXClass
            Get
                Return New RXClass(Target.ClassName)
            End Get
        End Property

        Public Function GetObject(mode As OpenMode) As DBObject
            Return Database.TransactionManager.TopTransaction.GetObject(Me, mode)
        End Function
    End Structure

    Public Class ObjectIdCollection
        Inherits List(Of ObjectId)

        Public Sub New()
        End Sub

        Public Sub New(ids As IEnumerable(Of ObjectId))
            MyBase.New(ids)
        End Sub
    End Class

    Public Class DBObject
        Friend Db As Database
        Friend H As Long
        Private erased As Boolean
        Private writeEnabled As Boolean
        ' The object's values, as they stand in the drawing file.
        Friend Data As New Dictionary(Of String, Object)

        Public ReadOnly Property ObjectId As ObjectId
            Get
                Return If(Db Is Nothing, ObjectId.Null, New ObjectId(Db, H))
            End Get
        End Property

        Public ReadOnly Property Id As ObjectId
            Get
                Return ObjectId
            End Get
        End Property

        Public ReadOnly Property Handle As Handle
            Get
                Return New Handle(H)
            End Get
        End Property

        Public ReadOnly Property IsErased As Boolean
            Get
                Return erased
            End Get
        End Property

        Public Property IsWriteEnabled As Boolean
            Get
                Return writeEnabled
            End Get
            Friend Set(value As Boolean)
                writeEnabled = value
            End Set
        End Property

        Friend Overridable ReadOnly Property ClassName As String
            Get
                Return If(Me.GetType().Namespace.StartsWith("Autodesk.Civil"), "AeccDb", "AcDb") & Me.GetType().Name
            End Get
        End Property

        ' Whether the object is still part of the drawing and is saved with it.
        Friend Overridable ReadOnly Property Alive As Boolean
            Get
                Return Not erased
            End Get
        End Property

        Public Sub UpgradeOpen()
            writeEnabled = True
        End Sub

        Public Sub [Erase]()
            ' Nothing checks that the object was opened for write, though AutoCAD throws
            ' eNotOpenForWrite when one opened for read is erased.
            erased = True
            Db?.Undo.Add(Sub() erased = False)
        End Sub

        Friend Sub SetValue(name As String, value As Object)
            Dim had = Data.ContainsKey(name), old = If(had, Data(name), Nothing)
            Data(name) = value
            Db?.Undo.Add(Sub() If had Then Data(name) = old Else Data.Remove(name))
        End Sub

        Friend Function Text(name As String) As String
            Return If(Data.ContainsKey(name), Convert.ToString(Data(name), CultureInfo.InvariantCulture), "")
        End Function

        ' A number as written; one that the drawing does not give throws.
        Friend Function Num(name As String) As Double
            Return Convert.ToDouble(Data(name), CultureInfo.InvariantCulture)
        End Function

        ' The object whose handle the value holds, or Null.
        Friend Function Ref(name As String) As ObjectId
            Return If(Data.ContainsKey(name), New ObjectId(Db, Convert.ToInt64(Text(name), 16)), ObjectId.Null)
        End Function

        Friend Overridable Function ToXml() As XElement
            Dim e As New XElement(Me.GetType().Name, New XAttribute("handle", Handle.ToString()))
            For Each kv In Data
                e.Add(New XAttribute(kv.Key, Convert.ToString(kv.Value, CultureInfo.InvariantCulture)))
            Next
            Return e
        End Function

        Friend Overridable Sub FromXml(e As XElement)
            For Each a In e.Attributes().Where(Function(x) x.Name <> "handle")
                Data(a.Name.LocalName) = a.Value
            Next
        End Sub

        ' A copy of the object added to another drawing, with a new handle.
        Friend Overridable Function CopyInto(target As Database) As DBObject
            Dim copy = DirectCast(MemberwiseClone(), DBObject)
            copy.Data = New Dictionary(Of String, Object)(Data)
            target.Add(copy)
            Return copy
        End Function

        ' Nothing native to free in the stand-in.
        Public Sub Dispose()
        End Sub
    End Class

    Public Class Entity
        Inherits DBObject

        Public Property Layer As String
            Get
                Return If(Data.ContainsKey("Layer"), Text("Layer"), "0")
            End Get
            Set(value As String)
                ' The value is set with no check that the entity is open for write, which AutoCAD
                ' requires.
                SetValue("Layer", value)
            End Set
        End Property
    End Class

    Public Structure Solid3dMassProperties
        Public ReadOnly Property Volume As Double

        Friend Sub New(volume As Double)
            Me.Volume = volume
        End Sub
    End Structure

    Public Class Solid3d
        Inherits Entity

        Friend Overrides ReadOnly Property ClassName As String
            Get
                Return "AcDb3dSolid"
            End Get
        End Property

        Public ReadOnly Property MassProperties As Solid3dMassProperties
            Get
                Return New Solid3dMassProperties(Num("Volume"))
            End Get
        End Property
    End Class

    Public Class BlockTable
        Inherits DBObject

        Default Public ReadOnly Property Item(name As String) As ObjectId
            Get
                ' Any name but model space throws, even *Paper_Space, which an AutoCAD drawing's
                ' block table always holds.
                If Not name.Equals(BlockTableRecord.ModelSpace, StringComparison.OrdinalIgnoreCase) Then
                    Throw New Exception(ErrorStatus.KeyNotFound, name)
                End If
                Return Db.Objects(1).ObjectId
            End Get
        End Property
    End Class

    ' Model space, the only block: it holds every entity of the drawing.
    Public Class BlockTableRecord
        Inherits DBObject

        Public Const ModelSpace As String = "*Model_Space"

        Public Function AppendEntity(ent As Entity) As ObjectId
            Db.Add(ent)
            Return ent.ObjectId
        End Function

        Public Function GetEnumerator() As IEnumerator(Of ObjectId)
            Return Db.Objects.OfType(Of Entity).Where(Function(e) Not e.IsErased).Select(Function(e) e.ObjectId).ToList().GetEnumerator()
        End Function
    End Class

    Public Class LayerTable
        Inherits DBObject

        Public Function Has(name As String) As Boolean
            Return Db.Named(Of LayerTableRecord)(name) IsNot Nothing
        End Function

        Public Function Add(record As LayerTableRecord) As ObjectId
            Db.Add(record)
            Return record.ObjectId
        End Function
    End Class

    Public Class LayerTableRecord
        Inherits DBObject

        Public Property Name As String
            Get
                Return Text("Name")
            End Get
            Set(value As String)
                SetValue("Name", value)
            End Set
        End Property
    End Class

    Public NotInheritable Class SymbolUtilityServices
        Public Shared Function GetBlockModelSpaceId(db As Database) As ObjectId
            Return db.Objects(1).ObjectId
        End Function
    End Class

    Public Class TransactionManager
        Private ReadOnly db As Database
        Friend ReadOnly Open As New List(Of Transaction)

        Friend Sub New(database As Database)
            db = database
        End Sub

        Public Function StartTransaction() As Transaction
            Open.Add(New Transaction(db))
            Return Open.Last()
        End Function

        Public ReadOnly Property TopTransaction As Transaction
            Get
                Return Open.LastOrDefault()
            End Get
        End Property
    End Class

    ' Transactions nest. One disposed without Commit undoes all that was done in the drawing since it
    ' started, including what inner transactions committed.
    Public Class Transaction
        Implements IDisposable

        Private ReadOnly db As Database
        Private ReadOnly mark As Integer
        Private committed As Boolean

        Friend Sub New(database As Database)
            db = database
            mark = db.Undo.Count
        End Sub

        Public Function GetObject(id As ObjectId, mode As OpenMode, Optional openErased As Boolean = False, Optional forceOpenOnLockedLayer As Boolean = False) As DBObject
            Dim obj = id.Target
            If obj Is Nothing Then Throw New Exception(ErrorStatus.NullObjectId, "eNullObjectId")
            If obj.IsErased AndAlso Not openErased Then Throw New Exception(ErrorStatus.WasErased, "eWasErased")
            obj.IsWriteEnabled = mode = OpenMode.ForWrite
            Return obj
        End Function

        ' The object is already in the drawing, added by AppendEntity, Add or AddNewRecord.
        Public Sub AddNewlyCreatedDBObject(obj As DBObject, add As Boolean)
        End Sub

        Public Sub Commit()
            committed = True
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            If Not committed Then
                For i = db.Undo.Count - 1 To mark Step -1
                    db.Undo(i).Invoke()
                Next
                db.Undo.RemoveRange(mark, db.Undo.Count - mark)
            End If
            db.TransactionManager.Open.Remove(Me)
        End Sub
    End Class

    Public Class Database
        Implements IDisposable

        Friend ReadOnly Objects As New List(Of DBObject)
        ' How to undo each change, in the order they were made.
        Friend ReadOnly Undo As New List(Of Action)

        Public ReadOnly Property TransactionManager As TransactionManager
        Public ReadOnly Property Filename As String = ""
        Public Property RetainOriginalThumbnailBitmap As Boolean
        Public ReadOnly Property SecurityParameters As SecurityParameters

        Public Sub New()
            Me.New(True, False)
        End Sub

        ''' <summary>
        ''' Both arguments are ignored, so the three tables and layer 0 are always built, whereas
        ''' AutoCAD leaves a database made with buildDefaultDrawing False empty until a file is read
        ''' into it.
        ''' </summary>
        Public Sub New(buildDefaultDrawing As Boolean, noDocument As Boolean)
            TransactionManager = New TransactionManager(Me)
            Load(Enumerable.Empty(Of XElement))
        End Sub

        ' Makes the drawing the three tables, the objects of these elements and layer "0".
        Private Sub Load(elements As IEnumerable(Of XElement))
            Objects.Clear()
            Add(New BlockTable, 1)
            Add(New BlockTableRecord, 2)
            Add(New LayerTable, 3)
            For Each e In elements
                Dim type = GetType(DBObject).Assembly.GetTypes().First(Function(t) t.Name = e.Name.LocalName AndAlso GetType(DBObject).IsAssignableFrom(t))
                Dim obj = DirectCast(Activator.CreateInstance(type, True), DBObject)
                obj.FromXml(e)
                Add(obj, Convert.ToInt64(e.@handle, 16))
            Next
            If Named(Of LayerTableRecord)("0") Is Nothing Then Add(New LayerTableRecord With {.Name = "0"})
            Undo.Clear()
        End Sub

        Public ReadOnly Property BlockTableId As ObjectId
            Get
                Return Objects(0).ObjectId
            End Get
        End Property

        Public ReadOnly Property LayerTableId As ObjectId
            Get
                Return Objects(2).ObjectId
            End Get
        End Property

        Friend Sub Add(obj As DBObject, Optional handle As Long = 0)
            obj.Db = Me
            obj.H = If(handle <> 0, handle, Objects.Max(Function(o) o.H) + 1)
            Objects.Add(obj)
            Undo.Add(Sub() Objects.Remove(obj))
        End Sub

        Friend Function Find(handle As Long) As DBObject
            Return Objects.Find(Function(o) o.H = handle)
        End Function

        ' The record of this type and name (layers, property set definitions), or Nothing.
        Friend Function Named(Of T As DBObject)(name As String) As T
            Return Objects.OfType(Of T).FirstOrDefault(Function(o) Not o.IsErased AndAlso o.Text("Name").Equals(name, StringComparison.OrdinalIgnoreCase))
        End Function

        ''' <summary>
        ''' The mode, code page flag and password are ignored. The file is read whole and not kept
        ''' open, so no lock is held, unlike AutoCAD with OpenForReadAndWriteNoShare.
        ''' </summary>
        Public Sub ReadDwgFile(fileName As String, mode As FileOpenMode, allowCPConversion As Boolean, password As String)
            Load(XDocument.Load(fileName).Root.Elements())
            _Filename = fileName
        End Sub

        ''' <summary>
        ''' This is empty, since ReadDwgFile has already read the file whole; in AutoCAD it loads
        ''' what is still unread and releases the file.
        ''' </summary>
        Public Sub CloseInput(closeInput As Boolean)
        End Sub

        ''' <summary>
        ''' bBakAndRename, version and security are ignored, so no backup of the old file is kept,
        ''' which AutoCAD does when bBakAndRename is True.
        ''' </summary>
        Public Sub SaveAs(fileName As String, bBakAndRename As Boolean, version As DwgVersion, security As SecurityParameters)
            Dim root As New XElement("Drawing")
            For Each obj In Objects.Skip(3).Where(Function(o) o.Alive)
                root.Add(obj.ToXml())
            Next
            root.Save(fileName)
            _Filename = fileName
        End Sub

        ' Copies each entity into the owner's drawing with a new handle, bringing its layer and its
        ' property sets with their definitions where that drawing lacks them.
        Public Sub WblockCloneObjects(ids As ObjectIdCollection, ownerId As ObjectId, mapping As IdMapping, cloning As DuplicateRecordCloning, deferTranslation As Boolean)
            ' mapping is left empty and cloning and deferTranslation are ignored, unlike AutoCAD,
            ' which records each source id with its clone in mapping. The copies join all entities
            ' of the owner's drawing whatever block ownerId names.
            Dim target = ownerId.Database
            For Each id In ids
                Dim ent = DirectCast(id.Target, Entity)
                CopyRecord(Of LayerTableRecord)(ent.Layer, target)
                Dim copy = ent.CopyInto(target)
                For Each ps In Objects.OfType(Of Aec.PropertyData.DatabaseServices.PropertySet).Where(Function(p) p.Alive AndAlso p.Ref("Owner").Equals(id))
                    CopyRecord(Of Aec.PropertyData.DatabaseServices.PropertySetDefinition)(ps.PropertySetDefinitionName, target)
                    ps.CopyInto(target).SetValue("Owner", copy.Handle.ToString())
                Next
            Next
        End Sub

        Private Sub CopyRecord(Of T As DBObject)(name As String, target As Database)
            If target.Named(Of T)(name) Is Nothing Then Named(Of T)(name).CopyInto(target)
        End Sub

        ''' <summary>
        ''' This is empty, so nothing is freed and the drawing stays usable, unlike AutoCAD, where
        ''' disposing releases the database.
        ''' </summary>
        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

End Namespace
