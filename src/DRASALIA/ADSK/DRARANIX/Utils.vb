Imports System.Collections.Specialized
Imports Autodesk.Aec.DatabaseServices
Imports Autodesk.Aec.PropertyData
Imports Autodesk.Aec.PropertyData.DirectAccess
Imports Autodesk.Aec.PropertyData.DatabaseServices
Imports Autodesk.AutoCAD.Colors
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.Internal
Imports Autodesk.Civil.DatabaseServices
Imports Autodesk.Civil.DatabaseServices.Structures


Namespace DRASALIA.ADSK.DRARANIX

Partial Public Class Utils

    Public Shared Sub CreatePipePropertySetDefinitions()
        CreatePropertySetDefinition(Globals.psPipesName, "Informações sobre Pipes - Country Kit Brazil 2026 - DRASALIA", AddressOf CreatePipeProperties)
    End Sub
    Public Shared Sub CreateStructurePropertySetDefinitions()
        CreatePropertySetDefinition(Globals.psStructureName, "Informações sobre Structures - Country Kit Brazil 2026 - DRASALIA", AddressOf CreateStructureProperties)
    End Sub
    Private Shared Sub CreatePropertySetDefinition(ByVal propSetDefName As String, ByVal description As String, ByVal addProperties As Action(Of PropertySetDefinition))
        Try
            ' The dictionary is read here outside a transaction, and FindStyle opens its own.
            Dim propSetDefDictionary = New DictionaryPropertySetDefinitions(Manager.AcadDatabase)
            Dim propSetDefId = FindStyle(propSetDefDictionary, propSetDefName) ' Utilizando a função para encontrar o PropertySetDefinition

            ' When the name is missing, FindStyle also prints its "not found" message, so that
            ' message appears before every successful creation.
            If (propSetDefId.IsNull OrElse propSetDefId.IsErased) Then
                Dim propSetDef = New PropertySetDefinition()
                propSetDef.SetToStandard(Manager.AcadDatabase)
                propSetDef.SubSetDatabaseDefaults(Manager.AcadDatabase)
                propSetDef.Description = description
                ' The definition applies only to 3D solids, which are the only entities
                ' ListAllPipeNetwork3DSolids inspects.
                Dim filter As New StringCollection From {"AcDb3dSolid"}
                propSetDef.SetAppliesToFilter(filter, False)

                ' Adiciona propriedades manualmente
                addProperties.Invoke(propSetDef)

                Using acTrans As Transaction = Manager.AcadDatabase.TransactionManager.StartTransaction
                    Dim propSetDefDictionary2 = New DictionaryPropertySetDefinitions(Manager.AcadDatabase)
                    ' This re-checks the name inside the transaction. Exit Sub disposes the
                    ' transaction without Commit, so the new definition is never added.
                    If propSetDefDictionary2.Has(propSetDefName, acTrans) Then
                        Manager.AcadEditor.WriteMessage($"{vbLf}Erro: definição '{propSetDefName}' já existe.{vbCrLf}")
                        Exit Sub
                    End If

                    propSetDefDictionary2.AddNewRecord(propSetDefName, propSetDef)
                    ' The dictionary record is added first. The object is then registered with the
                    ' transaction so that Commit persists it.
                    acTrans.AddNewlyCreatedDBObject(propSetDef, True)
                    acTrans.Commit()
                End Using

                Manager.AcadEditor.WriteMessage($"{vbLf}Definição '{propSetDefName}' criada com sucesso.{vbCrLf}")
            End If
        Catch ex As Autodesk.AutoCAD.Runtime.Exception
            Manager.AcadEditor.WriteMessage($"{vbLf}Erro ao criar '{propSetDefName}': {ex.Message}{vbCrLf}")
        End Try
    End Sub
    Private Shared Sub AddManualProperties(propSetDef As PropertySetDefinition, props() As (description As String, name As String, dataType As DataType))
        Dim Order As Integer = 1
        For Each prop In props
            Dim pDef As New PropertyDefinition()
            pDef.SetToStandard(Manager.AcadDatabase)
            pDef.SubSetDatabaseDefaults(Manager.AcadDatabase)
            pDef.Description = prop.description
            pDef.Name = prop.name
            pDef.DataType = prop.dataType
            ' Every property here is Text, so each one starts as "—" until UpdateProperty writes a
            ' value.
            pDef.DefaultData = If(prop.dataType = DataType.Text, "—", 0.0)
            pDef.IsReadOnly = True
            pDef.IsVisible = True
            propSetDef.Definitions.Add(pDef)
            ' Display order starts at 1 and follows the tuple array, so reordering the arrays
            ' reorders the columns.
            propSetDef.SetDisplayOrder(pDef, Order)
            Order += 1
        Next
    End Sub
    Private Shared Sub CreatePipeProperties(ByVal propSetDef As PropertySetDefinition)
        ' These names are the keys callers pass in the values dictionary, and HANDLE_PIPE is read
        ' back by ListAllPipeNetwork3DSolids. Renaming one breaks those lookups.
        Dim props = {
      ("Inner Diameter", "DIAMETRO", DataType.Text),
      ("Start Station", "EST_INICIAL", DataType.Text),
      ("End Station", "EST_FINAL", DataType.Text),
      ("Slope", "DECLIVIDADE", DataType.Text),
      ("Start Structure", "DISPOSITIVO_INICIAL", DataType.Text),
      ("End Structure", "DISPOSITIVO_FINAL", DataType.Text),
      ("Start Northing", "NORTE_INICIAL", DataType.Text),
      ("Start Easting", "ESTE_INICIAL", DataType.Text),
      ("Start Invert Elevation", "GI_INICIAL", DataType.Text),
      ("End Northing", "NORTE_FINAL", DataType.Text),
      ("End Easting", "ESTE_FINAL", DataType.Text),
      ("End Invert Elevation", "GI_FINAL", DataType.Text),
      ("2D Length", "EXTENSAO_2D", DataType.Text),
      ("3D Length", "EXTENSAO_3D", DataType.Text),
      ("Minimum Cover", "RECOBRIMENTO_MINIMO", DataType.Text),
      ("Maximum Cover", "RECOBRIMENTO_MAXIMO", DataType.Text),
      ("Handle", "HANDLE_PIPE", DataType.Text)
}
        AddManualProperties(propSetDef, props)
    End Sub
    Private Shared Sub CreateStructureProperties(ByVal propSetDef As PropertySetDefinition)
        Dim props = {
      ("Name", "NOME", DataType.Text),
      ("Station", "ESTACA", DataType.Text),
      ("Insertion Northing", "NORTE", DataType.Text),
      ("Insertion Easting", "ESTE", DataType.Text),
      ("Insertion Rim Elevation", "TOPO", DataType.Text),
      ("Sump Elevation", "FUNDO", DataType.Text),
      ("Rim to Sump", "ALTURA", DataType.Text),
      ("Handle", "HANDLE_STRUCTURE", DataType.Text)
}
        AddManualProperties(propSetDef, props)
    End Sub
    Public Shared Sub AttachPropertySetToObject(ent As Autodesk.AutoCAD.DatabaseServices.DBObject, propSetName As String)
        ' Recupera o dicionário de Property Sets do banco de dados.
        Dim propSetDefDictionary = New DictionaryPropertySetDefinitions(Manager.AcadDatabase)

        ' Tenta localizar o Property Set Definition baseado no nome informado.
        Dim propSetDefId = FindStyle(propSetDefDictionary, propSetName)

        Try
            ' Verifica se o ID do Property Set foi encontrado.
            If propSetDefId.IsNull OrElse propSetDefId.IsErased Then
                Manager.AcadEditor.WriteMessage($"{vbLf}PropertySetDefinition '{propSetName}' não encontrado ou inválido.")
                Exit Sub
            End If

            ' Inicia uma transação para modificar o objeto.
            Using acTransaction = Manager.AcadDatabase.TransactionManager.StartTransaction
                ' Adiciona o Property Set ao objeto na transação.
                PropertyDataServices.AddPropertySet(acTransaction.GetObject(ent.ObjectId, OpenMode.ForWrite, False, True), propSetDefId)
                acTransaction.Commit()
            End Using

        Catch ex As Autodesk.AutoCAD.Runtime.Exception
            ' Exibe mensagem de erro em caso de falha.
            Manager.AcadEditor.WriteMessage($"{vbLf}Erro ao aplicar o Property Set '{propSetName}': {ex.Message} ({ex.ErrorStatus})")
        End Try
    End Sub


    ' Função para recuperar uma entrada específica do dicionário
    Public Shared Function FindStyle(ByRef dict As DictionaryPropertySetDefinitions,
                                 ByVal key As String) As ObjectId
        Dim retVal As ObjectId = ObjectId.Null ' Inicializa o retorno com um valor nulo

        Try
            ' This is read-only. The early Return disposes the transaction without Commit, which
            ' loses nothing.
            Using tr As Transaction = Manager.AcadDatabase.TransactionManager.StartTransaction()
                ' Verifica se o dicionário contém a chave especificada
                If Not dict.Has(key, tr) Then
                    Manager.AcadEditor.WriteMessage($"{vbLf}Não foi possível encontrar o PS: {key}{vbCrLf}")
                    Return ObjectId.Null
                End If

                ' Recupera o ObjectId associado à chave
                retVal = dict.GetAt(key)
                tr.Commit() ' Confirma a transação
            End Using
        Catch ex As Autodesk.AutoCAD.Runtime.Exception
            Manager.AcadEditor.WriteMessage($"{vbLf}Erro: {ex.Message}{vbCrLf}")
        End Try

        Return retVal ' Retorna o ObjectId encontrado ou nulo em caso de erro
    End Function

    Public Shared Sub SetPSDataToObject(entId As ObjectId, propertysetName As String, values As Dictionary(Of String, Object))
        ' Start a transaction in entId.Database
        Using tr As Transaction = entId.Database.TransactionManager.StartTransaction()
            ' Get the DBObject
            Dim dbObj As Autodesk.AutoCAD.DatabaseServices.DBObject = tr.GetObject(entId, OpenMode.ForRead)
            ' With create left True, a missing set is attached here. The definition is looked up
            ' in Manager.AcadDatabase, so entId must belong to that database.
            Dim pset As PropertySet = GetPropertySetFromEntity(propertysetName, dbObj, tr)
            If Not IsNothing(pset) Then
                UpdatePropertySetData(pset, values)
            End If
            ' Commit runs even when no set was found, so an attachment made in
            ' GetPropertySetFromEntity is kept.
            tr.Commit()
        End Using
    End Sub

    Private Shared Function GetPropertySetFromEntity(propertysetName As String, ent As Autodesk.AutoCAD.DatabaseServices.DBObject, tran As Transaction, Optional create As Boolean = True) As PropertySet

        Dim pset As PropertySet = GetPropertySetFromExistings(ent, propertysetName, tran)
        If pset Is Nothing Then
            If create Then
                Dim pSetDictionary = New DictionaryPropertySetDefinitions(Manager.AcadDatabase)
                Dim objId = FindStyle(pSetDictionary, propertysetName)
                If Not objId.IsNull Then
                    If Not ent.IsWriteEnabled Then
                        ' dbObj was opened ForRead, and attaching a set modifies the entity.
                        ent.UpgradeOpen()
                    End If
                    PropertyDataServices.AddPropertySet(ent, objId)
                    ' The set is read back so the caller receives the newly attached one. This can
                    ' still be Nothing.
                    pset = GetPropertySetFromExistings(ent, propertysetName, tran)
                End If
            End If
        End If
        Return pset
    End Function

    ' Helper to get existing or newly attached PropertySet from an entity
    Private Shared Function GetPropertySetFromExistings(ent As Autodesk.AutoCAD.DatabaseServices.DBObject, propertysetName As String, tran As Transaction) As PropertySet

        Dim pset As PropertySet = Nothing
        ' Any failure returns Nothing, which callers treat the same as "not attached".
        Try
            ' Obtenha os PropertySets existentes
            Dim idsTotal As ObjectIdCollection = PropertyDataServices.GetPropertySets(ent)
            ' Itere sobre os PropertySets existentes
            For Each psId In idsTotal
                Dim existingPset = TryCast(tran.GetObject(psId, OpenMode.ForRead), PropertySet)
                If existingPset IsNot Nothing AndAlso
                    existingPset.PropertySetDefinitionName.Equals(propertysetName, StringComparison.CurrentCultureIgnoreCase) Then
                    pset = existingPset
                    Exit For
                End If
            Next
        Catch
        End Try

        Return pset
    End Function

    ' Helper to update data in an existing PropertySet from a key-value dictionary
    Private Shared Sub UpdatePropertySetData(pSet As PropertySet, values As Dictionary(Of String, Object))
        ' The set was opened ForRead by GetPropertySetFromExistings.
        If Not pSet.IsWriteEnabled Then
            pSet.UpgradeOpen()
        End If

        For Each kv In values
            UpdateProperty(pSet, kv.Key, kv.Value)
        Next
    End Sub
    Private Shared Sub UpdateProperty(pset As PropertySet, propName As String, propValue As Object)
        Dim index As Integer = -1
        Try
            ' An unknown property name leaves index at -1, and that key is silently skipped.
            index = pset.PropertyNameToId(propName)
        Catch ex As Autodesk.AutoCAD.Runtime.Exception
        End Try
        If index > -1 Then

            Dim currentValue As Object = pset.GetAt(index)
            ' If currentValue and propValue AND
            ' both objects are numbers
            If IsNumeric(currentValue) AndAlso IsNumeric(propValue) Then
                ' Tente converter propValue para o tipo subjácente de currentValue
                If TypeOf currentValue Is Integer Then
                    propValue = Convert.ToInt32(propValue)
                ElseIf TypeOf currentValue Is Double Then
                    propValue = Convert.ToDouble(propValue)
                ElseIf TypeOf currentValue Is Decimal Then
                    propValue = Convert.ToDecimal(propValue)
                ElseIf TypeOf currentValue Is Single Then
                    propValue = Convert.ToSingle(propValue)
                End If
            End If

            ' Se propValue for do tipo string realizar ajustes para comparações
            If TypeOf propValue Is String Then
                ' Remove espaços no início e no fim
                propValue = propValue.Trim
            End If
            ' Campara para definir se deve atualizar
            If (Not currentValue.Equals(propValue)) Then
                Try
                    ' If SetAt rejects the value's type, it is retried as text. ToString uses the
                    ' current culture, so Double 1.5 is written as "1,5" under pt-BR.
                    pset.SetAt(index, propValue)
                Catch ex As Autodesk.AutoCAD.Runtime.Exception
                    pset.SetAt(index, propValue.ToString)
                End Try
            End If
        End If

    End Sub

    ' Requires references to AecBaseMgd, AeccDbMgd, AcDbMgd (AutoCAD .NET dlls).
    Public Shared Function ListAllPipeNetwork3DSolids(ByVal db As Database) As List(Of Tuple(Of ObjectId, String, Handle))
        ' Preenchendo a lista existingSolidList com a finalidade de buscar 
        ' um sólido 3D já existente para o que seria criado, a fim de 
        ' evitar inserções repetidas. 
        'Este processo funciona quando executado pelo botão de exportação, 
        'porém, ao ser executado indiretamente por outro plugin que o chame 
        'durante o processo de importação das seções transversais, este poderá 
        'chamar primeiramente a função de limpeza de Handles associados à rede para evitar
        ' repetições da solid. 
        Globals.existingSolidList = New List(Of Tuple(Of ObjectId, String, Handle))
        Dim resultList As New List(Of Tuple(Of ObjectId, String, Handle))()

        Using tr = db.TransactionManager.StartTransaction()
            Dim bt = DirectCast(tr.GetObject(db.BlockTableId, OpenMode.ForRead), BlockTable)
            Dim btr = DirectCast(tr.GetObject(bt(BlockTableRecord.ModelSpace), OpenMode.ForRead), BlockTableRecord)

            For Each objId As ObjectId In btr
                ' Non-entity ids yield Nothing, and TypeOf Nothing Is Solid3d is False.
                Dim ent = TryCast(tr.GetObject(objId, OpenMode.ForRead), Autodesk.AutoCAD.DatabaseServices.Entity)

                If TypeOf ent Is Solid3d Then
                    Dim entityType As String = ""
                    Dim entityHandle As Handle = Nothing

                    Try
                        ' Verifica se o Solid3D possui o PropertySet "Pipes"
                        Dim pipePropertySet As PropertySet = GetPropertySetFromEntity(Globals.psPipesName, ent, tr, False)

                        If Not IsNothing(pipePropertySet) Then
                            entityType = "Pipe"
                            ' Coletando o handle de PS_Pipes
                            Dim pipeProperties As Dictionary(Of String, Object) = GetPropertySetDataFromEntity(objId, Globals.psPipesName)
                            Dim handleValue As Object = Nothing
                            If pipeProperties.TryGetValue("HANDLE_PIPE", handleValue) Then
                                Dim handleString As String = handleValue.ToString() ' Obtém a string do handle
                                ' The handle is stored as a hexadecimal string. Example: "1A3F"
                                ' gives 6719. Text that is not hex, such as the default "—", leaves
                                ' the default Handle.
                                Dim handleNumber As Long
                                If Long.TryParse(handleString, Globalization.NumberStyles.HexNumber, Nothing, handleNumber) Then entityHandle = New Handle(handleNumber)
                            End If
                        Else
                            Try
                                ' Se não for Pipe, verifica se possui o PropertySet "Structures"
                                Dim structurePropertySet As PropertySet = GetPropertySetFromEntity(Globals.psStructureName, ent, tr, False)

                                If Not IsNothing(structurePropertySet) Then
                                    entityType = "Structure"
                                    ' Coletando o handle de PS_Structures
                                    Dim structureProperties As Dictionary(Of String, Object) = GetPropertySetDataFromEntity(objId, Globals.psStructureName)
                                    Dim handleValue As Object = Nothing
                                    If structureProperties.TryGetValue("HANDLE_STRUCTURE", handleValue) Then
                                        Dim handleString As String = handleValue.ToString() ' Obtém a string do handle
                                        Dim handleNumber As Long
                                        If Long.TryParse(handleString, Globalization.NumberStyles.HexNumber, Nothing, handleNumber) Then entityHandle = New Handle(handleNumber)
                                    End If
                                End If
                            Catch ex As Autodesk.AutoCAD.Runtime.Exception
                                ' Solids marked "Desconhecido" and solids with neither set (empty
                                ' type) are both left out of the result.
                                entityType = "Desconhecido"
                            End Try
                        End If
                    Catch ex As Autodesk.AutoCAD.Runtime.Exception

                    End Try

                    ' Adiciona o sólido apenas se tiver uma classificação válida
                    If entityType <> "" AndAlso entityType <> "Desconhecido" Then
                        ' The pipe set is checked first, so a solid carrying both sets is listed
                        ' as "Pipe". If the handle property is absent, entityHandle stays at the
                        ' default Handle, whose value is 0.
                        resultList.Add(New Tuple(Of ObjectId, String, Handle)(objId, entityType, entityHandle))
                    End If
                End If
            Next

            tr.Commit()
        End Using

        Return resultList
    End Function

    ' Requires references to AecBaseMgd, AeccDbMgd, AcDbMgd (AutoCAD .NET dlls).
    Public Shared Function GetAllPipeNetworkHandles() As List(Of Handle)

        ' Each call replaces the global list. Within each network, pipes come before structures.
        Globals.pipeStructureHandles = New List(Of Handle)
        'Para checar se um sólido já existe em vez de ser criado
        'é necessário carrega-los primeiramente aqui.
        Using tr = Manager.AcadDatabase.TransactionManager.StartTransaction
            ' Get all pipe network objects (pipes and structures)
            For Each pipeNetwork In Manager.CivilDoc.GetPipeNetworkIds()
                ' Ids that are not a Network are skipped.
                Dim networkObj = TryCast(tr.GetObject(pipeNetwork, OpenMode.ForRead), Network)
                If Not networkObj Is Nothing Then
                    ' Add pipes to the list
                    For Each pipeId In networkObj.GetPipeIds()
                        Dim pipe = TryCast(tr.GetObject(pipeId, OpenMode.ForRead), Pipe)
                        If Not pipe Is Nothing Then
                            Globals.pipeStructureHandles.Add(pipe.Handle)
                        End If
                    Next
                    ' Add structures to the list
                    For Each structId In networkObj.GetStructureIds()
                        Dim [structure] = TryCast(tr.GetObject(structId, OpenMode.ForRead), [Structure])
                        If Not [structure] Is Nothing Then
                            Globals.pipeStructureHandles.Add([structure].Handle)
                        End If
                    Next
                End If
            Next
            tr.Commit()
        End Using

        Return Globals.pipeStructureHandles
    End Function

    ' Função para exibição dos possíveis problemas das tubulações e singularidades
    Public Shared Sub PrintProblems()
        If Globals.notCreatedPipesStructures.Count > 0 Then
            ' Encontrar o tamanho máximo para cada coluna
            Dim maxWidthHandle As Integer = 6
            Dim maxWidthDispositivo As Integer = 11
            Dim maxWidthRede As Integer = 4

            ' Verificar a largura máxima para cada coluna
            For Each item In Globals.notCreatedPipesStructures
                If item.Item1.Length > maxWidthHandle Then maxWidthHandle = item.Item1.Length
                If item.Item2.Length > maxWidthDispositivo Then maxWidthDispositivo = item.Item2.Length
                If item.Item3.Length > maxWidthRede Then maxWidthRede = item.Item3.Length
            Next

            Manager.AcadEditor.WriteMessage($"{vbCrLf}Objetos que não foram convertidos para sólido: (provavelmente por não terem o respectivo catálogo de drenagem instalado)")
            Manager.AcadEditor.WriteMessage($"{vbCrLf}")
            ' Two spaces separate columns. Example: with a 6-character maximum handle, the handle
            ' column is 8 wide.
            Dim headerRow As String = "Handle".PadRight(maxWidthHandle + 2) & "Dispositivo".PadRight(maxWidthDispositivo + 2) & "Rede".PadRight(maxWidthRede)
            Manager.AcadEditor.WriteMessage($"{vbCrLf}{headerRow}")
            For Each item In Globals.notCreatedPipesStructures
                Dim row As String = item.Item1.PadRight(maxWidthHandle + 2) & item.Item2.PadRight(maxWidthDispositivo + 2) & item.Item3.PadRight(maxWidthRede)
                Manager.AcadEditor.WriteMessage($"{vbCrLf}{row}")
            Next
            Manager.AcadEditor.WriteMessage($"{vbCrLf}")
            ' This opens the text window so the table is visible without the user expanding the
            ' command line.
            Global.Autodesk.AutoCAD.Internal.Utils.ShowHideTextWindow(True)
        End If
    End Sub

End Class

End Namespace
