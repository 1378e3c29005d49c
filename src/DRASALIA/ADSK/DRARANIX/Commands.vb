' Implements the ExportPipeNetworkSolids command, which turns selected pipe network parts into
' solids and writes them to the current drawing, an existing DWG or a new DWG. The user picks
' pipes or structures, or answers a keyword to choose whole networks from a list or take all of
' them. Typing a keyword does not end the selection normally: the handler throws an exception
' carrying the keyword, and the Catch block acts on it. A single transaction on the current
' drawing covers both the export and the later copy step. Shared lists such as createdIds and
' existingSolidList are reset at the start of each run and then decide what is copied or erased.
Imports System.IO
Imports System.Windows.Forms

Imports Aec = Autodesk.Civil.DatabaseServices
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.EditorInput
Imports Autodesk.AutoCAD.Runtime

Imports ExportPipeNetworkSolids.DRASALIA.ADSK.DRARANIX.Utils
Imports ExportPipeNetworkSolids.DRASALIA.ADSK.DRARANIX.Manager

Imports ExportPipeNetworkSolids.DRASALIA.ADSK.DRARANIX.Globals


Namespace DRASALIA.ADSK.DRARANIX

Public Class Commands
    <CommandMethod("ExportPipeNetworkSolids")>
    Public Shared Sub ExpPipeNetSolids()
        ' Lists the solids already in the current drawing. The "Existente" branch replaces this
        ' list with the solids found in the target file.
        existingSolidList = ListAllPipeNetwork3DSolids(AcadDatabase)
        ' Cleared on every run so that problems from an earlier run are not carried into this one.
        notCreatedPipesStructures = New List(Of Tuple(Of String, String, String))

        pipeStructureHandles = GetAllPipeNetworkHandles()
        ' Exits before any property set definitions are created when the drawing has no networks.
        If pipeStructureHandles.Count = 0 Then
            AcadEditor.WriteMessage(vbLf & "Não há redes neste arquivo.")
            Exit Sub
        End If

        CreatePipePropertySetDefinitions()
        CreateStructurePropertySetDefinitions()

        Dim allNetworksObjIdCollection = New ObjectIdCollection

        ' Reset for this run. Item1 is a created entity in the current drawing and Item2 is the
        ' handle compared with Item3 of existingSolidList entries. Its Count later decides whether
        ' the destination prompt appears.
        createdIds = New List(Of Tuple(Of ObjectId, Handle))

        Dim pso = New PromptSelectionOptions()

        'Utilizando um KeywordOptions aqui com a intenção de permitir o uso do ESC
        ' Create the classic full command prompt (caret required)
        pso.Keywords.Add("LIsta")
        ' A typed keyword raises KeywordInput instead of ending GetSelection. Pso_KeywordInput
        ' turns it into an exception that the Catch block below reads.
        pso.Keywords.Add("TOdas")
        Dim keywordDisplayString As String = pso.Keywords.GetDisplayString(True)
        pso.MessageForAdding = vbLf & "Selecione os objetos ou " & keywordDisplayString
        pso.MessageForRemoval = vbLf & "Remova os objetos da seleção ou " & keywordDisplayString

        AddHandler pso.KeywordInput, AddressOf Pso_KeywordInput

        Dim psr As PromptSelectionResult = Nothing
        ' Only the "Corrente" branch commits this transaction. Every other exit disposes it
        ' uncommitted, so the solids are rolled back from the current drawing after they have been
        ' cloned elsewhere.
        Using t = AcadDatabase.TransactionManager.StartTransaction

            Try
                psr = AcadEditor.GetSelection(pso)

                If psr.Status = PromptStatus.OK Then

                    Dim pipeOrStructIdCol As New ObjectIdCollection
                    For Each objId As ObjectId In psr.Value.GetObjectIds
                        ' If even one pipe or structure is selected, only those are exported and
                        ' the other picks are ignored. For example, 2 pipes plus 1 other object
                        ' export just the 2 pipes. Without any pipes or structures, all picks go
                        ' to the network export.
                        If objId.ObjectClass.Name.Equals("AeccDbPipe") Or objId.ObjectClass.Name.Equals("AeccDbStructure") Then
                            pipeOrStructIdCol.Add(objId)
                        Else
                            allNetworksObjIdCollection.Add(objId)
                        End If
                    Next
                    If pipeOrStructIdCol.Count > 0 Then
                        ExportIndividualPipeStructureToSolid(t, pipeOrStructIdCol)
                    Else
                        ExportAllPipeNetworksToSolid(t, allNetworksObjIdCollection)
                    End If
                End If

            Catch ex As System.Exception

                ' An AutoCAD exception with ErrorStatus.OK is the keyword signal thrown by
                ' Pso_KeywordInput, and its Message holds the typed keyword. Any other exception
                ' is reported as an error.
                If TypeOf ex Is Autodesk.AutoCAD.Runtime.Exception Then
                    Dim exception As Autodesk.AutoCAD.Runtime.Exception = CType(ex, Autodesk.AutoCAD.Runtime.Exception)

                    If exception.ErrorStatus = Autodesk.AutoCAD.Runtime.ErrorStatus.OK Then
                        Dim keyword As String = exception.Message
                        If keyword.Equals("LIsta", StringComparison.OrdinalIgnoreCase) Then
                            Dim snForm As New Form_SelectNetwork
                            snForm.ShowDialog()
                            ' SelectedNetworks is read from the form class itself, not from the
                            ' snForm instance. An empty result ends the command with nothing
                            ' committed.
                            If Form_SelectNetwork.SelectedNetworks.Count = 0 Then
                                Exit Sub
                            Else
                                For Each kvp As KeyValuePair(Of String, List(Of ObjectId)) In Form_SelectNetwork.SelectedNetworks
                                    Dim networkObjIdList As List(Of ObjectId) = kvp.Value
                                    For Each networkObjId In networkObjIdList
                                        allNetworksObjIdCollection.Add(networkObjId)
                                    Next
                                Next
                                ExportAllPipeNetworksToSolid(t, allNetworksObjIdCollection)
                            End If

                        ElseIf keyword.Equals("TOdas", StringComparison.OrdinalIgnoreCase) Then
                            Dim allnetIdList As New List(Of ObjectId)
                            ' Every pipe network id in the Civil document is opened and kept only
                            ' if it really is an Aec.Network.
                            For Each networkId As ObjectId In CivilDoc.GetPipeNetworkIds
                                Dim network As DBObject = t.GetObject(networkId, OpenMode.ForRead)
                                If TypeOf network Is Aec.Network Then

                                    allnetIdList.Add(networkId)
                                End If
                            Next
                            For Each allnetId In allnetIdList
                                allNetworksObjIdCollection.Add(allnetId)
                            Next
                            ExportAllPipeNetworksToSolid(t, allNetworksObjIdCollection)
                        End If
                    Else
                        AcadEditor.WriteMessage(vbLf & "Erro inesperado: {0}", ex.Message)
                    End If
                Else
                    AcadEditor.WriteMessage(vbLf & "Erro inesperado: {0}", ex.Message)
                End If

            End Try

            Dim filepath As String = String.Empty

            ' When nothing was created, no destination is asked for and the transaction is
            ' disposed without a commit.
            If createdIds.Count > 0 Then

                Dim extdb As Database = Nothing

                'Perguntar para qual arquivo exportar
                Dim pkoWhere As New PromptKeywordOptions(vbLf & "Exportar os sólidos para:")
                pkoWhere.Keywords.Add("Corrente", "Corrente", "arquivo Corrente")
                pkoWhere.Keywords.Add("Existente", "Existente", "arquivo Existente")
                pkoWhere.Keywords.Add("Novo", "Novo", "arquivo Novo")
                ' Pressing Enter accepts "Corrente". Any other status, such as ESC, exits and
                ' rolls back the created solids.
                pkoWhere.Keywords.Default = "Corrente"

                Dim where As PromptResult = AcadEditor.GetKeywords(pkoWhere)

                If where.Status <> PromptStatus.OK Then
                    Exit Sub
                End If

                ' These checks compare against the global names of the keywords added above.
                ' Renaming a keyword means changing both places.
                If where.StringResult = "Corrente" Then
                    ' Committing keeps the created solids in the current drawing, and the command
                    ' ends there.
                    t.Commit()
                    PrintProblems()
                    Exit Sub

                ElseIf where.StringResult = "Existente" Then

                    Dim selFile As New OpenFileDialog()
                    selFile.InitialDirectory = Path.GetDirectoryName(AcadDatabase.Filename)
                    selFile.Title = "Selecione o arquivo DWG"
                    selFile.FileName = ""
                    selFile.DefaultExt = "dwg"
                    selFile.Filter = "Arquivos DWG (*.dwg)|*.dwg"
                    selFile.Multiselect = False

                    If selFile.ShowDialog() = DialogResult.OK Then

                        If File.Exists(selFile.FileName) Then
                            filepath = selFile.FileName
                            extdb = New Database()
                            ' The file is opened without sharing. CloseInput(True) loads it fully
                            ' so that the SaveAs below can overwrite the same path.
                            extdb.ReadDwgFile(filepath, FileOpenMode.OpenForReadAndWriteNoShare, True, "")
                            extdb.CloseInput(True)

                            'atualiza lista de sólidos existentes
                            existingSolidList = ListAllPipeNetwork3DSolids(extdb)

                            Using etr = extdb.TransactionManager.StartTransaction()

                                'apaga o sólido se já existir
                                ''condição i uma forma de se apagar de trás para frente
                                For i As Integer = existingSolidList.Count - 1 To 0 Step -1
                                    Dim solidInfo = existingSolidList(i)
                                    For Each createdId In createdIds

                                        Dim solid3dId As ObjectId = solidInfo.Item1
                                        Dim parentHandle As Handle = solidInfo.Item3

                                        If parentHandle.Equals(createdId.Item2) Then
                                            ' Erased objects are skipped, and objects on locked
                                            ' layers are still opened, so old solids on locked
                                            ' layers can be replaced.
                                            Dim solidnet3d = TryCast(etr.GetObject(solid3dId, OpenMode.ForWrite, False, True), Autodesk.AutoCAD.DatabaseServices.Entity)
                                            If solidnet3d IsNot Nothing Then
                                                solidnet3d.Erase()
                                            End If
                                            ' Each old solid is matched to at most one created id,
                                            ' then the inner loop stops.
                                            existingSolidList.RemoveAt(i)
                                            Exit For
                                        End If
                                    Next
                                Next

                                Dim extmodelSpaceID As ObjectId = SymbolUtilityServices.GetBlockModelSpaceId(extdb)
                                Dim extmodelSpaceBlkTblRec As BlockTableRecord = CType(etr.GetObject(extmodelSpaceID, OpenMode.ForWrite), BlockTableRecord)

                                For Each createdId In createdIds
                                    Dim objId As ObjectId = createdId.Item1
                                    ' The created entity is read through the current drawing's
                                    ' open transaction t, because it has not been committed yet.
                                    Dim obj As DBObject = objId.GetObject(OpenMode.ForRead)
                                    If TypeOf obj Is Entity Then

                                        Dim ism As New IdMapping()
                                        Dim oisc As New ObjectIdCollection({createdId.Item1})
                                        ' Each entity is cloned on its own into the target's model
                                        ' space. DuplicateRecordCloning.Ignore keeps the target's
                                        ' symbol table records when names clash.
                                        AcadDatabase.WblockCloneObjects(oisc, extmodelSpaceID, ism, DuplicateRecordCloning.Ignore, False)

                                    End If
                                Next

                                etr.Commit()
                            End Using

                            ' Overwrites the chosen file in place and keeps its original
                            ' thumbnail.
                            extdb.RetainOriginalThumbnailBitmap = True
                            extdb.SaveAs(filepath, True, DwgVersion.Newest, extdb.SecurityParameters)
                            extdb.Dispose()

                        Else
                            ' Reached when the selected path no longer exists, so nothing is
                            ' written and problems are not printed.
                            MessageBox.Show("Arquivo inválido. Verifique.", "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
                            Exit Sub
                        End If
                    End If
                    ' Runs even when the dialog was cancelled. Because t is never committed in
                    ' this branch, the solids end up only in the target file.
                    PrintProblems()
                    Exit Sub

                ElseIf where.StringResult = "Novo" Then

                    Dim selFolder As New SaveFileDialog()
                    selFolder.InitialDirectory = Path.GetDirectoryName(AcadDatabase.Filename)
                    selFolder.Title = "Selecione a pasta e digite o nome do arquivo DWG"
                    selFolder.FileName = ""
                    selFolder.DefaultExt = "dwg"
                    selFolder.Filter = "Arquivos DWG (*.dwg)|*.dwg"
                    selFolder.AddExtension = True
                    selFolder.CheckPathExists = True

                    If selFolder.ShowDialog() = DialogResult.OK Then
                        filepath = selFolder.FileName
                        ' Builds an empty default drawing in memory that is not attached to an
                        ' open document.
                        extdb = New Database(True, True)
                        extdb.CloseInput(True)

                        Using etr = extdb.TransactionManager.StartTransaction()

                            Dim extmodelSpaceID As ObjectId = SymbolUtilityServices.GetBlockModelSpaceId(extdb)
                            Dim extmodelSpaceBlkTblRec As BlockTableRecord = CType(etr.GetObject(extmodelSpaceID, OpenMode.ForWrite), BlockTableRecord)

                            For Each createdId In createdIds
                                Dim objId As ObjectId = createdId.Item1
                                Dim obj As DBObject = objId.GetObject(OpenMode.ForRead)
                                If TypeOf obj Is Entity Then

                                    Dim ism As New IdMapping()
                                    Dim oisc As New ObjectIdCollection({createdId.Item1})
                                    AcadDatabase.WblockCloneObjects(oisc, extmodelSpaceID, ism, DuplicateRecordCloning.Ignore, False)

                                End If
                            Next

                            'commita transação
                            etr.Commit()
                        End Using

                        ' Writes the new drawing to the chosen path; the dialog has already
                        ' checked that the folder exists.
                        extdb.SaveAs(filepath, True, DwgVersion.Newest, extdb.SecurityParameters)
                        extdb.Dispose()

                    End If

                    PrintProblems()

                End If


            End If

        End Using

    End Sub

    ''' <summary>
    ''' Carries the typed keyword as the exception message with ErrorStatus.OK, so the handler in
    ''' ExpPipeNetSolids can tell it apart from real failures.
    ''' </summary>
    Private Shared Sub Pso_KeywordInput(sender As Object, e As SelectionTextInputEventArgs)

        Throw New Autodesk.AutoCAD.Runtime.Exception(ErrorStatus.OK, e.Input)
    End Sub

End Class

End Namespace
