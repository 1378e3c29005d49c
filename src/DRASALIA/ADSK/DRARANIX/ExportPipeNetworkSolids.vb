' Turns Civil 3D pipe network parts (pipes and structures) into standalone 3D solids in model
' space, each on a layer chosen from the part's style name, and fills a property set on each solid
' with the part's data. Both public entry points, one for whole networks and one for individually
' selected ids, pass each part to ExportSolidAndAddPropertySets. That method erases any solid
' already recorded in Globals.existingSolidList for the same part handle, and records zero-volume
' parts in Globals.notCreatedPipesStructures. Each new solid id is stored with its part's handle
' in Globals.createdIds. All objects are opened through the caller's transaction, so nothing is
' kept unless the caller commits it.
Imports System.Collections.Generic
Imports Autodesk.AutoCAD
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.EditorInput
Imports Autodesk.AutoCAD.Runtime
Imports Autodesk.Civil
Imports Autodesk.Civil.ApplicationServices
Imports Autodesk.Civil.DatabaseServices

Namespace DRASALIA.ADSK.DRARANIX
Public Class ExportPipeNetworkSolids

    Public createdSolids As New ObjectIdCollection

    ''' <summary>
    ''' An empty collection means every network of the active Civil document. Because ids is passed
    ''' ByVal, replacing it here leaves the caller's collection unchanged. In each network all pipes
    ''' are exported first, then all structures.
    ''' </summary>
    Public Shared Sub ExportAllPipeNetworksToSolid(tr As Transaction, ids As ObjectIdCollection)
        If ids.Count = 0 Then
            'se a lista recebida estiver vazia, cria uma nova lista com as networks
            ids = New ObjectIdCollection
            For Each id As ObjectId In Manager.CivilDoc.GetPipeNetworkIds
                ids.Add(id)
            Next
        End If

        For Each idNetwork As ObjectId In ids
            'em cada network
            Dim network As Network = TryCast(tr.GetObject(idNetwork, OpenMode.ForRead), Network)

            'obtém os sólidos das estruturas e tubulações e insere nos layers correspondentes
            If network IsNot Nothing Then
                For Each id As ObjectId In network.GetPipeIds
                    Dim pipe As Pipe = TryCast(tr.GetObject(id, OpenMode.ForRead), Pipe)

                    If pipe IsNot Nothing Then
                        ' The part's own database is passed on, so the solid and any new layer go
                        ' into the same database as the part.
                        ExportSolidAndAddPropertySets(tr, id.Database, pipe, Globals.psPipesName)
                    End If
                Next

                For Each id As ObjectId In network.GetStructureIds
                    Dim [structure] As [Structure] = TryCast(tr.GetObject(id, OpenMode.ForRead), [Structure])

                    If [structure] IsNot Nothing Then
                        ExportSolidAndAddPropertySets(tr, id.Database, [structure], Globals.psStructureName)
                    End If
                Next
            End If
        Next
    End Sub

    Public Shared Sub ExportIndividualPipeStructureToSolid(tr As Transaction, ids As ObjectIdCollection)
        For Each id As ObjectId In ids
            ' The RX class name is checked before anything is opened. Ids of any other class are
            ' skipped without error.
            If id.ObjectClass.Name.Equals("AeccDbPipe") Then
                Dim pipe As Pipe = TryCast(tr.GetObject(id, OpenMode.ForRead), Pipe)

                If pipe IsNot Nothing Then
                    ExportSolidAndAddPropertySets(tr, id.Database, pipe, Globals.psPipesName)
                End If

            ElseIf id.ObjectClass.Name.Equals("AeccDbStructure") Then
                Dim [structure] As [Structure] = TryCast(tr.GetObject(id, OpenMode.ForRead), [Structure])

                If [structure] IsNot Nothing Then
                    ExportSolidAndAddPropertySets(tr, id.Database, [structure], Globals.psStructureName)
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' Replaces the part's earlier solid, creates the new one on its layer, appends it to model
    ''' space, and then attaches and fills its property set.
    ''' </summary>
    Private Shared Sub ExportSolidAndAddPropertySets(tr As Transaction, db As Database, obj As Part, psName As String)
        'verifica se o pipe/structure já possui sólido, se sim, apaga
        For Each tuple As Tuple(Of ObjectId, String, Handle) In Globals.existingSolidList
            Dim idSolid As ObjectId = tuple.Item1
            Dim handlePipeStructure As Handle = tuple.Item3

            If handlePipeStructure.Equals(obj.Handle) Then
                ' The last argument forces the open even when the solid is on a locked layer, so
                ' the erase is not refused.
                Dim existingSolid As Autodesk.AutoCAD.DatabaseServices.Entity = tr.GetObject(idSolid, OpenMode.ForWrite, False, True)
                existingSolid.Erase()

                ' Removing an item while enumerating is tolerated only because the loop exits at
                ' once. Only the first matching solid is erased.
                Globals.existingSolidList.Remove(tuple)
                Exit For
            End If
        Next

        'verifica se o sólido é válido, se não for, registra e sai
        Dim solid As Solid3d = obj.Solid3dBody
        ' This check comes after the erase above. A part whose body has zero volume keeps no solid
        ' at all and is only recorded in the failure list; its body, outside the drawing, is disposed.
        If solid.MassProperties.Volume = 0 Then
            solid.Dispose()
            ' Stores the handle as text, the part name and the network name.
            Globals.notCreatedPipesStructures.Add(Tuple.Create(obj.Handle.ToString, obj.Name, obj.NetworkName))
            Exit Sub
        End If


        'verifica o tipo do objeto e escolhe o layer, caso o layer de determinado tipo de sólido não exista, irá adicionar

        Dim objectType As String = ""
        ' The comparisons are case-sensitive. Pipes are matched by style prefix only. Structures
        ' test Contains for BUEIRO and LOBO first, so a style "CX BUEIRO" gives BUEIRO rather than
        ' CAIXA. As an example, a pipe style "TUBO 600" gives "TUBO" and the layer "H-3D-TUBO".
        If TypeOf obj Is Pipe Then
            If obj.StyleName.StartsWith("TUBO") Then
                objectType = "TUBO"
            ElseIf obj.StyleName.StartsWith("BUEIRO") Then
                objectType = "BUEIRO"
            ElseIf obj.StyleName.StartsWith("DRENO") Then
                objectType = "DRENO"
            Else
                objectType = "DISPOSITIVO"
            End If
        ElseIf TypeOf obj Is [Structure] Then
            If obj.StyleName.Contains("BUEIRO") Then
                objectType = "BUEIRO"
            ElseIf obj.StyleName.Contains("LOBO") Then
                objectType = "BL"
            ElseIf obj.StyleName.StartsWith("CX") Then
                objectType = "CAIXA"
            ElseIf obj.StyleName.StartsWith("DESCIDAS") Then
                objectType = "DESCIDA"
            ElseIf obj.StyleName.StartsWith("DISSIPADOR") Then
                objectType = "DISSIPADOR"
            ElseIf obj.StyleName.StartsWith("POÇO") Then
                objectType = "PV"
            Else
                objectType = "DISPOSITIVO"
            End If
        Else
            ' Any Part that is neither Pipe nor Structure falls back to DISPOSITIVO.
            objectType = "DISPOSITIVO"
        End If

        Dim layerName = "H-3D-" & objectType.ToUpper

        Dim bt As BlockTable = tr.GetObject(db.BlockTableId, OpenMode.ForRead)
        Dim lt As LayerTable = tr.GetObject(db.LayerTableId, OpenMode.ForRead)

        ' The layer is created the first time it is needed, with default settings. UpgradeOpen
        ' switches the table to write before Add.
        If Not lt.Has(layerName) Then
            'acrescenta um layer com esse nome

            lt.UpgradeOpen()
            Dim newLayer As New LayerTableRecord With {.Name = layerName}
            lt.Add(newLayer)
            tr.AddNewlyCreatedDBObject(newLayer, True)
        End If

        ' Assigning the layer by name needs that layer to exist in the database, which the step
        ' above ensures.
        solid.Layer = layerName

        'add solid to modelspace
        Dim btr As BlockTableRecord = tr.GetObject(bt(BlockTableRecord.ModelSpace), OpenMode.ForWrite)
        ' Appending gives the solid its ObjectId, and solid.Id is used below for the property set
        ' and the createdIds mapping, so this must come first.
        btr.AppendEntity(solid)
        tr.AddNewlyCreatedDBObject(solid, True)

        '-------------------------
        'cria Property Sets
        '-------------------------
        Utils.AttachPropertySetToObject(solid, psName)


        '-------------------------
        'cria parâmetros da PS
        '-------------------------
        CreatePSparameters(tr, obj, solid.Id, psName)

        'salva os ObjectIds relacionados para mapeamento
        Globals.createdIds.Add(Tuple.Create(solid.Id, obj.Handle))
    End Sub

    ''' <summary>
    ''' Collects property values keyed by property-set field name into one dictionary and writes
    ''' them in a single call. The keys differ between pipes and structures.
    ''' </summary>
    Private Shared Sub CreatePSparameters(tr As Transaction, obj As Part, solidId As ObjectId, psName As String)
        Dim propsDic As New Dictionary(Of String, Object)

        ' Invokes the getter and stores "-" if it throws, so one unreadable value does not abort
        ' the whole property set.
        Dim safeAdd As Action(Of String, Func(Of Object)) = Sub(key As String, func As Func(Of Object))
                                                                'segura propriedades que usam graphNode.DisplayString, caso não existam, haverá erro, então é inserido um valor "não encontrado"
                                                                Try
                                                                    propsDic.Add(key, func.Invoke)
                                                                Catch ex As System.Exception
                                                                    propsDic.Add(key, "-")
                                                                End Try
                                                            End Sub

        '----------------
        'obtem as propriedades
        '----------------
        If TypeOf obj Is Pipe Then
            Dim pipe As Pipe = obj

            ' "F3" gives three decimals in the current culture, so a diameter of 0.6 becomes
            ' "0.600m".
            propsDic.Add("DIAMETRO", pipe.InnerDiameterOrWidth.ToString("F3") & "m")

            'alinhamento
            If Not pipe.RefAlignmentId.IsNull Then
                ' Stations are read only when the pipe references an alignment. They are stored as
                ' raw numbers, not formatted strings.
                safeAdd.Invoke("EST_INICIAL", Function() pipe.StartStation)
                safeAdd.Invoke("EST_FINAL", Function() pipe.EndStation)
            Else
                propsDic.Add("EST_INICIAL", "-")
                propsDic.Add("EST_FINAL", "-")
            End If

            ' The slope value is formatted as it stands with a "%" suffix, so 1.5 becomes "1.50%".
            propsDic.Add("DECLIVIDADE", pipe.Slope.ToString("F2") & "%")

            Dim structStart As [Structure] = Nothing
            Dim structEnd As [Structure] = Nothing
            ' A null or erased structure id makes GetObject throw. The empty Catch leaves the
            ' variable Nothing.
            Try
                structStart = TryCast(tr.GetObject(pipe.StartStructureId, OpenMode.ForRead, False, True), [Structure])
            Catch
            End Try

            Try
                structEnd = TryCast(tr.GetObject(pipe.EndStructureId, OpenMode.ForRead, False, True), [Structure])
            Catch
            End Try

            ' An unopened structure yields "-" through the null-conditional operator.
            propsDic.Add("DISPOSITIVO_INICIAL", If(structStart?.Name, "-"))
            propsDic.Add("DISPOSITIVO_FINAL", If(structEnd?.Name, "-"))
            ' Y is written as north and X as east with four decimals. Z is written with three
            ' decimals and "m".
            propsDic.Add("NORTE_INICIAL", pipe.StartPoint.Y.ToString("F4"))
            propsDic.Add("ESTE_INICIAL", pipe.StartPoint.X.ToString("F4"))
            propsDic.Add("GI_INICIAL", pipe.StartPoint.Z.ToString("F3") & "m")
            propsDic.Add("NORTE_FINAL", pipe.EndPoint.Y.ToString("F4"))
            propsDic.Add("ESTE_FINAL", pipe.EndPoint.X.ToString("F4"))
            propsDic.Add("GI_FINAL", pipe.EndPoint.Z.ToString("F3") & "m")
            propsDic.Add("EXTENSAO_2D", pipe.Length2D.ToString("F3") & "m")
            propsDic.Add("EXTENSAO_3D", pipe.Length3D.ToString("F3") & "m")
            propsDic.Add("RECOBRIMENTO_MINIMO", pipe.MinimumCover.ToString("F3") & "m")
            propsDic.Add("RECOBRIMENTO_MAXIMO", pipe.MaximumCover.ToString("F3") & "m")
            propsDic.Add("HANDLE_PIPE", pipe.Handle.ToString)

        ElseIf TypeOf obj Is [Structure] Then
            Dim [structure] As [Structure] = obj

            propsDic.Add("NOME", [structure].Name)


            If Not [structure].RefAlignmentId.IsNull Then
                ' Station is read only when an alignment is referenced. Otherwise "-" is written.
                safeAdd.Invoke("ESTACA", Function() [structure].Station)
            Else
                propsDic.Add("ESTACA", "-")
            End If

            propsDic.Add("NORTE", [structure].Northing.ToString("F4"))
            propsDic.Add("ESTE", [structure].Easting.ToString("F4"))
            propsDic.Add("TOPO", [structure].RimElevation.ToString("F3") & "m")
            propsDic.Add("FUNDO", [structure].SumpElevation.ToString("F3") & "m")
            ' The height is formatted inside the getter, so a failure while reading it also stores
            ' "-".
            safeAdd.Invoke("ALTURA", Function() [structure].RimToSumpHeight.ToString("F3") & "m")
            propsDic.Add("HANDLE_STRUCTURE", [structure].Handle.ToString)
        End If

        Utils.SetPSDataToObject(solidId, psName, propsDic)
    End Sub

End Class
End Namespace
