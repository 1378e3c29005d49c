' Stand-in for the property data of AutoCAD Architecture (AutoCAD Civil 3D can't be had here): only
' the members the plug-in calls. Definitions and property sets are objects of the drawing; a set
' keeps the names, types and values of its properties and the handle of the object it is attached to.
Imports System.Collections.Specialized
Imports System.Globalization
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.Runtime

Namespace Autodesk.Aec.PropertyData
    Public Enum DataType
        Real
        Text
    End Enum
End Namespace

Namespace Autodesk.Aec.PropertyData.DatabaseServices

    Public Class PropertyDefinition
        Public Property Name As String
        Public Property Description As String
        Public Property DataType As DataType
        Public Property DefaultData As Object
        Public Property IsReadOnly As Boolean
        Public Property IsVisible As Boolean
        Friend DisplayOrder As Integer

        ''' <summary>
        ''' These two are empty in this stub, as are the two of the same names on
        ''' PropertySetDefinition, so a definition keeps whatever its properties were given; in
        ''' AutoCAD Architecture they fill the definition with its standard and database default
        ''' settings.
        ''' </summary>
        Public Sub SetToStandard(db As Database)
        End Sub

        Public Sub SubSetDatabaseDefaults(db As Database)
        End Sub

        ' A value of this property as written in the drawing file.
        Friend Function Parse(value As String) As Object
            Return If(DataType = DataType.Text, value, CObj(Double.Parse(value, CultureInfo.InvariantCulture)))
        End Function
    End Class

    Public Class PropertySetDefinition
        Inherits DBObject

        Public ReadOnly Property Definitions As New List(Of PropertyDefinition)

        Public Sub SetToStandard(db As Database)
        End Sub

        Public Sub SubSetDatabaseDefaults(db As Database)
        End Sub

        Public Property Description As String
            Get
                Return Text("Description")
            End Get
            Set(value As String)
                SetValue("Description", value)
            End Set
        End Property

        ''' <summary>
        ''' The Boolean is ignored in this stub, which only stores the class names joined by commas,
        ''' while the library also uses it to decide what kind of object the definition applies to.
        ''' </summary>
        Public Sub SetAppliesToFilter(filter As StringCollection, isPropertySet As Boolean)
            SetValue("AppliesTo", String.Join(",", filter.Cast(Of String)))
        End Sub

        Public Sub SetDisplayOrder(definition As PropertyDefinition, order As Integer)
            definition.DisplayOrder = order
        End Sub

        Friend Overrides Function ToXml() As XElement
            Dim e = MyBase.ToXml()
            For Each d In Definitions
                e.Add(New XElement("PropertyDefinition", New XAttribute("Name", d.Name), New XAttribute("Description", d.Description),
                                   New XAttribute("DataType", d.DataType), New XAttribute("DefaultData", Convert.ToString(d.DefaultData, CultureInfo.InvariantCulture)),
                                   New XAttribute("IsReadOnly", d.IsReadOnly), New XAttribute("IsVisible", d.IsVisible), New XAttribute("DisplayOrder", d.DisplayOrder)))
            Next
            Return e
        End Function

        Friend Overrides Sub FromXml(e As XElement)
            MyBase.FromXml(e)
            For Each p In e.Elements()
                Dim d As New PropertyDefinition With {.Name = p.@Name, .Description = p.@Description, .DataType = [Enum].Parse(GetType(DataType), p.@DataType),
                    .IsReadOnly = Boolean.Parse(p.@IsReadOnly), .IsVisible = Boolean.Parse(p.@IsVisible), .DisplayOrder = CInt(p.@DisplayOrder)}
                d.DefaultData = d.Parse(p.@DefaultData)
                Definitions.Add(d)
            Next
        End Sub
    End Class

    Public Class DictionaryPropertySetDefinitions
        Private ReadOnly db As Database

        Public Sub New(database As Database)
            db = database
        End Sub

        ''' <summary>
        ''' The transaction is ignored in this stub, which looks the name up straight in the
        ''' drawing, while the library reads the dictionary through the given transaction.
        ''' </summary>
        Public Function Has(name As String, tr As Transaction) As Boolean
            Return db.Named(Of PropertySetDefinition)(name) IsNot Nothing
        End Function

        Public Function GetAt(name As String) As ObjectId
            Dim definition = db.Named(Of PropertySetDefinition)(name)
            If definition Is Nothing Then Throw New Exception(ErrorStatus.KeyNotFound, name)
            Return definition.ObjectId
        End Function

        Public Sub AddNewRecord(name As String, definition As PropertySetDefinition)
            definition.Data("Name") = name
            db.Add(definition)
        End Sub
    End Class

    Public Class PropertySetData
        Public ReadOnly Property Id As Integer
        Private ReadOnly value As Object

        Friend Sub New(id As Integer, value As Object)
            Me.Id = id
            Me.value = value
        End Sub

        Public Function GetData() As Object
            Return value
        End Function
    End Class

    Public Class PropertySet
        Inherits DBObject

        Private properties As New List(Of PropertyDefinition)
        Private values As New List(Of Object)

        Public ReadOnly Property PropertySetDefinitionName As String
            Get
                Return Text("PropertySetDefinitionName")
            End Get
        End Property

        ' A set is saved with the object it is attached to.
        Friend Overrides ReadOnly Property Alive As Boolean
            Get
                Return Not IsErased AndAlso Ref("Owner").Target IsNot Nothing AndAlso Not Ref("Owner").IsErased
            End Get
        End Property

        ' Attaches a new set of this definition to the object, its values at their defaults.
        Friend Shared Sub Attach(obj As DBObject, definition As PropertySetDefinition)
            Dim ps As New PropertySet
            ps.Data("Owner") = obj.Handle.ToString()
            ps.Data("PropertySetDefinitionName") = definition.Text("Name")
            For Each d In definition.Definitions
                ps.properties.Add(d)
                ps.values.Add(d.DefaultData)
            Next
            obj.Db.Add(ps)
        End Sub

        Public Function PropertyNameToId(name As String) As Integer
            Dim id = properties.FindIndex(Function(p) p.Name = name)
            If id < 0 Then Throw New Exception(ErrorStatus.KeyNotFound, name)
            Return id
        End Function

        Public Function PropertyIdToName(id As Integer) As String
            Return properties(id).Name
        End Function

        Public Function GetAt(id As Integer) As Object
            Return values(id)
        End Function

        ' A Text property takes only a String.
        Public Sub SetAt(id As Integer, value As Object)
            If properties(id).DataType = DataType.Text AndAlso Not TypeOf value Is String Then
                Throw New Exception(ErrorStatus.InvalidInput, $"{properties(id).Name} is a Text property")
            End If
            Dim old = values(id)
            values(id) = value
            Db?.Undo.Add(Sub() values(id) = old)
        End Sub

        Public ReadOnly Property PropertySetData As List(Of PropertySetData)
            Get
                Return values.Select(Function(v, i) New PropertySetData(i, v)).ToList()
            End Get
        End Property

        Friend Overrides Function ToXml() As XElement
            Dim e = MyBase.ToXml()
            For i = 0 To values.Count - 1
                e.Add(New XElement("Property", New XAttribute("Name", properties(i).Name), New XAttribute("DataType", properties(i).DataType),
                                   New XAttribute("Value", Convert.ToString(values(i), CultureInfo.InvariantCulture))))
            Next
            Return e
        End Function

        Friend Overrides Sub FromXml(e As XElement)
            MyBase.FromXml(e)
            For Each p In e.Elements()
                Dim d As New PropertyDefinition With {.Name = p.@Name, .DataType = [Enum].Parse(GetType(DataType), p.@DataType)}
                properties.Add(d)
                values.Add(d.Parse(p.@Value))
            Next
        End Sub

        Friend Overrides Function CopyInto(target As Database) As DBObject
            Dim copy = DirectCast(MyBase.CopyInto(target), PropertySet)
            copy.values = New List(Of Object)(values)
            Return copy
        End Function
    End Class

    Public NotInheritable Class PropertyDataServices
        Public Shared Sub AddPropertySet(obj As DBObject, propertySetDefinitionId As ObjectId)
            PropertySet.Attach(obj, DirectCast(propertySetDefinitionId.Target, PropertySetDefinition))
        End Sub

        Public Shared Function GetPropertySets(obj As DBObject) As ObjectIdCollection
            Return New ObjectIdCollection(obj.Db.Objects.OfType(Of PropertySet).Where(Function(p) Not p.IsErased AndAlso p.Ref("Owner").Equals(obj.ObjectId)).Select(Function(p) p.ObjectId))
        End Function
    End Class

End Namespace
