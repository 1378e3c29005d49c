Imports Autodesk.Aec.PropertyData.DatabaseServices
Imports Autodesk.AutoCAD.DatabaseServices

Namespace DRASALIA.ADSK.DRARANIX

Partial Public Class Utils

    ' Returns each property's name with its value from the entity's set of this definition, read in
    ' the entity's own database (another drawing when an export target is scanned). Empty when the
    ' entity carries no such set.
    Public Shared Function GetPropertySetDataFromEntity(objId As ObjectId, propertysetName As String) As Dictionary(Of String, Object)
        Dim values As New Dictionary(Of String, Object)
        Using tr As Transaction = objId.Database.TransactionManager.StartTransaction()
            Dim dbObj As Autodesk.AutoCAD.DatabaseServices.DBObject = tr.GetObject(objId, OpenMode.ForRead)
            Dim pset As PropertySet = GetPropertySetFromExistings(dbObj, propertysetName, tr)
            If Not IsNothing(pset) Then
                For Each data As PropertySetData In pset.PropertySetData
                    values(pset.PropertyIdToName(data.Id)) = data.GetData()
                Next
            End If
            tr.Commit()
        End Using
        Return values
    End Function

End Class

End Namespace
