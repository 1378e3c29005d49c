Imports System.Globalization
Imports System.IO
Imports Autodesk.Aec.PropertyData.DatabaseServices
Imports Autodesk.AutoCAD.ApplicationServices.Core
Imports Autodesk.AutoCAD.DatabaseServices
Imports ExportPipeNetworkSolids.DRASALIA.ADSK.DRARANIX
Imports Xunit

' The tests share the plug-in's static state and standard input, so they run one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Each test runs the command on a fresh copy of a drawing, answers its prompts from a string and
''' then reads the solids back, either from the active document or from the file on disk.
''' </summary>
Public Class CommandTests

    ' Runs the command on a copy of the drawing, answering its prompts with these lines; returns what it wrote.
    Private Shared Function Run(input As String, Optional drawing As String = "sample.dwg") As String
        ' Working on a temporary copy keeps the drawing from the test folder unchanged, so every
        ' test starts from the same parts; opening it also makes it the active document that
        ' Current returns.
        Dim path = IO.Path.GetTempFileName()
        File.Copy(drawing, path, True)
        Application.DocumentManager.Open(path)
        Return Typed(input, AddressOf Commands.ExpPipeNetSolids)
    End Function

    Private Shared Function Typed(input As String, command As Action) As String
        ' With the invariant culture, numbers written by the command use a dot as the decimal
        ' separator, as in "0.600m" and "7456120.2500" below, on any machine.
        Threading.Thread.CurrentThread.CurrentCulture = CultureInfo.InvariantCulture
        Dim output As New StringWriter, stdout = Console.Out
        ' Each prompt of the command reads the next line of this string, so "25 21" & vbLf & "C" &
        ' vbLf answers the selection and then the destination.
        Console.SetIn(New StringReader(input))
        Console.SetOut(output)
        Try
            command()
        Finally
            ' Restoring standard output in Finally keeps later tests writing to the console even
            ' when the command throws.
            Console.SetOut(stdout)
        End Try
        Return output.ToString()
    End Function

    Private Shared ReadOnly Property Current As Database
        Get
            Return Application.DocumentManager.MdiActiveDocument.Database
        End Get
    End Property

    Private Shared Function Read(path As String) As Database
        ' A database without a document, read from disk, shows what the command actually saved to
        ' the file rather than what is open in the editor.
        Dim db As New Database(False, True)
        db.ReadDwgFile(path, FileOpenMode.OpenForReadAndReadShare, True, "")
        Return db
    End Function

    ' The solids of a drawing, each with its layer and property values, by the handle of its part.
    Private Shared Function Solids(db As Database) As Dictionary(Of String, Dictionary(Of String, Object))
        Dim result As New Dictionary(Of String, Dictionary(Of String, Object))
        Using tr = db.TransactionManager.StartTransaction()
            ' Only 3D solids in model space are collected; every other entity is skipped.
            For Each id As ObjectId In CType(tr.GetObject(SymbolUtilityServices.GetBlockModelSpaceId(db), OpenMode.ForRead), BlockTableRecord)
                Dim solid = TryCast(tr.GetObject(id, OpenMode.ForRead), Solid3d)
                If solid Is Nothing Then Continue For
                ' Both sets are merged into one dictionary, so a solid with either kind can be
                ' checked by property name, and its layer is added under the key "Layer".
                Dim values = Utils.GetPropertySetDataFromEntity(id, "PS_Pipes"), part As Object = Nothing
                For Each kv In Utils.GetPropertySetDataFromEntity(id, "PS_Structure")
                    values(kv.Key) = kv.Value
                Next
                values("Layer") = solid.Layer
                ' The key is the handle of the pipe, else of the structure, else "solid " with the
                ' solid's own handle, as for solid 13 in Job8, which has no property set.
                If Not values.TryGetValue("HANDLE_PIPE", part) AndAlso Not values.TryGetValue("HANDLE_STRUCTURE", part) Then part = "solid " & solid.Handle.ToString()
                ' Add throws on a key already present, so two solids for the same part fail the
                ' test; the counts in Job7 and Job8 depend on this.
                result.Add(part.ToString(), values)
            Next
        End Using
        Return result
    End Function

    Private Shared Function PartHandles(db As Database) As String
        ' Sorting and joining the keys lets one string hold the whole result, e.g. parts 25 and 21
        ' give "21 25".
        Return String.Join(" ", Solids(db).Keys.OrderBy(Function(k) k))
    End Function

    ' From a timer on this thread, acts on the dialog as soon as it is open.
    Private Shared Sub OnDialog(act As Action(Of Form))
        ' The timer ticks on the test thread, so it fires only while a message loop runs there,
        ' such as the loop of the modal dialog the command opens; OnDialog must therefore be
        ' called before Run.
        Dim timer As New Timer With {.Interval = 100}
        AddHandler timer.Tick, Sub()
                                   Dim dialog = Windows.Forms.Application.OpenForms.Cast(Of Form).LastOrDefault(Function(f) f.Visible)
                                   If dialog Is Nothing Then Return
                                   ' Disposing the timer before acting makes the handler run only
                                   ' once, even if the action keeps the dialog open.
                                   timer.Dispose()
                                   act(dialog)
                               End Sub
        timer.Start()
    End Sub

    Private Shared Function Find(Of T As Control)(dialog As Form, Optional text As String = Nothing) As T
        ' Mnemonic ampersands are removed before comparing, so "&Open" matches "Open"; First
        ' throws when nothing matches, which fails the test.
        Return dialog.Controls.OfType(Of T).First(Function(c) text Is Nothing OrElse c.Text.Replace("&", "") = text)
    End Function

    ' Types the file name into the file dialog and presses its button.
    Private Shared Sub ChooseFile(path As String, button As String)
        OnDialog(Sub(dialog)
                     ' The editable combo box is the file-name box of the file dialog.
                     dialog.Controls.OfType(Of ComboBox).First(Function(c) c.DropDownStyle = ComboBoxStyle.DropDown).Text = path
                     Find(Of Button)(dialog, button).PerformClick()
                 End Sub)
    End Sub

    <Fact>
    Public Sub Job1_DrawingWithoutNetworks_AddsNothing()
        ' "<Drawing />" is a drawing with no objects in the stub's file format.
        File.WriteAllText("empty.dwg", "<Drawing />")
        Assert.Contains("Não há redes neste arquivo.", Run("", "empty.dwg"))
        ' Not even the definitions are created when the drawing has no networks.
        Assert.False(New DictionaryPropertySetDefinitions(Current).Has("PS_Pipes", Nothing))
    End Sub

    <Fact>
    Public Sub Job2_PropertySetDefinitions_AreCreatedOnceThenReused()
        ' Escape cancels the selection, yet both definitions are reported as created, so they are
        ' made before the prompt.
        Dim first = Run(ChrW(27) & vbLf)
        Assert.Contains("Definição 'PS_Pipes' criada com sucesso.", first)
        Assert.Contains("Definição 'PS_Structure' criada com sucesso.", first)
        ' Typed reuses the document already open, so this second run finds the definitions and
        ' creates neither again.
        Assert.DoesNotContain("criada", Typed(ChrW(27) & vbLf, AddressOf Commands.ExpPipeNetSolids))
        Dim dictionary As New DictionaryPropertySetDefinitions(Current)
        Using tr = Current.TransactionManager.StartTransaction()
            Dim pipes = CType(tr.GetObject(dictionary.GetAt("PS_Pipes"), OpenMode.ForRead), PropertySetDefinition).Definitions
            Dim structures = CType(tr.GetObject(dictionary.GetAt("PS_Structure"), OpenMode.ForRead), PropertySetDefinition).Definitions
            Assert.Equal({17, 8}, {pipes.Count, structures.Count})
            ' The first and last names show the order in which the properties are defined.
            Assert.Equal({"DIAMETRO", "HANDLE_PIPE", "NOME", "HANDLE_STRUCTURE"}, {pipes.First.Name, pipes.Last.Name, structures.First.Name, structures.Last.Name})
        End Using
    End Sub

    <Fact>
    Public Sub Job3_PickedParts_GetSolidsWithFilledPropertySets_PickedNetworksIgnored()
        ' Handle 20 is picked too, yet only solids for parts 25 and 21 come out.
        Run("25 21 20" & vbLf & "C" & vbLf)
        Dim exported = Solids(Current)
        Assert.Equal("21 25", PartHandles(Current))
        Dim pipe = exported("25"), [structure] = exported("21")
        ' Lengths come out with three decimals and an "m", coordinates with four decimals and the
        ' slope as a percent.
        Assert.Equal({"H-3D-TUBO", "0.600m", "120.5", "1.75%", "PV-01", "PV-02", "7456120.2500", "99.500m", "40.006m"},
                     {pipe("Layer"), pipe("DIAMETRO"), pipe("EST_INICIAL"), pipe("DECLIVIDADE"), pipe("DISPOSITIVO_INICIAL"), pipe("DISPOSITIVO_FINAL"), pipe("NORTE_INICIAL"), pipe("GI_FINAL"), pipe("EXTENSAO_3D")})
        Assert.Equal({"H-3D-PV", "PV-01", "120.5", "334210.5000", "102.400m", "2.200m"},
                     {[structure]("Layer"), [structure]("NOME"), [structure]("ESTACA"), [structure]("ESTE"), [structure]("TOPO"), [structure]("ALTURA")})
    End Sub

    <Fact>
    Public Sub Job4_PickedNetworks_ExportAllTheirParts()
        Run("30" & vbLf & "C" & vbLf)
        ' Picking network 30 alone exports its four parts, 31 to 34.
        Assert.Equal("31 32 33 34", PartHandles(Current))
    End Sub

    <Fact>
    Public Sub Job5_Lista_ExportsTheCheckedNetworks_CancelarExportsNothing()
        OnDialog(Sub(dialog)
                     ' The networks sit under the first root node; only "Rede Bueiro" is checked
                     ' here.
                     Find(Of TreeView)(dialog).Nodes(0).Nodes.Cast(Of TreeNode).Single(Function(n) n.Text = "Rede Bueiro").Checked = True
                     Find(Of Button)(dialog, "Exportar").PerformClick()
                 End Sub)
        Run("LI" & vbLf & "C" & vbLf)
        Assert.Equal("31 32 33 34", PartHandles(Current))

        Dim allChecked As Boolean
        OnDialog(Sub(dialog)
                     Dim redes = Find(Of TreeView)(dialog).Nodes(0)
                     ' Checking the root node checks every network under it, which allChecked
                     ' records before the dialog is cancelled.
                     redes.Checked = True
                     allChecked = redes.Nodes.Cast(Of TreeNode).All(Function(n) n.Checked)
                     Find(Of Button)(dialog, "Cancelar").PerformClick()
                 End Sub)
        ' After Cancelar the destination prompt never appears; Run opened a fresh copy, so Current
        ' shows only this run's result.
        Assert.DoesNotContain("Exportar os sólidos", Run("lista" & vbLf))
        Assert.True(allChecked)
        Assert.Empty(Solids(Current))
    End Sub

    <Fact>
    Public Sub Job6_Todas_FromTheHost_ExportsEveryNetwork_OnTheLayerOfEachStyle()
        Dim drawing = Path.GetTempFileName()
        File.Copy("sample.dwg", drawing, True)
        ' The command runs from the host program, given the drawing and the plug-in assembly, and
        ' QSAVE writes the drawing back so Read can see it.
        Typed(String.Join(vbLf, "ExportPipeNetworkSolids", "TO", "C", "QSAVE", ""),
              Sub() AcadHost.Main({drawing, GetType(Commands).Assembly.Location}))
        ' Substring(5) drops the "H-3D-" prefix of each layer, leaving the name tied to the part's
        ' style, e.g. "H-3D-PV" gives "PV".
        Dim layers = Solids(Read(drawing)).ToDictionary(Function(s) s.Key, Function(s) s.Value("Layer").ToString().Substring(5))
        Assert.Equal(New Dictionary(Of String, String) From {
            {"21", "PV"}, {"22", "PV"}, {"23", "BL"}, {"24", "CAIXA"}, {"25", "TUBO"}, {"26", "TUBO"}, {"27", "DRENO"},
            {"31", "BUEIRO"}, {"32", "DESCIDA"}, {"33", "DISSIPADOR"}, {"34", "BUEIRO"}}, layers)
    End Sub

    <Fact>
    Public Sub Job7_CurrentDrawing_SecondRunReplacesEachSolid()
        ' The empty line takes the default destination, which puts the 11 solids into the open
        ' drawing.
        Run("TO" & vbLf & vbLf)
        Assert.Equal(11, Solids(Current).Count)
        Typed("TO" & vbLf & "corrente" & vbLf, AddressOf Commands.ExpPipeNetSolids)
        ' Still 11 after the second run: each solid of a part was replaced, since Solids would
        ' throw on a repeated part key.
        Assert.Equal(11, Solids(Current).Count)
    End Sub

    <Fact>
    Public Sub Job8_ExistingDrawing_ReplacesTheSolidOfTheSamePart_AddsTheOthers()
        Dim target = Path.GetTempFileName()
        ' Solid 11 carries a set for part 25, solid 13 has none and solid 14 has one whose value
        ' names no picked part.
        File.WriteAllText(target, "<Drawing>
  <PropertySetDefinition handle=""10"" Name=""PS_Pipes""><PropertyDefinition Name=""HANDLE_PIPE"" Description="""" DataType=""Text"" DefaultData="""" IsReadOnly=""true"" IsVisible=""true"" DisplayOrder=""1"" /></PropertySetDefinition>
  <Solid3d handle=""11"" Volume=""1"" />
  <PropertySet handle=""12"" Owner=""11"" PropertySetDefinitionName=""PS_Pipes""><Property Name=""HANDLE_PIPE"" DataType=""Text"" Value=""25"" /></PropertySet>
  <Solid3d handle=""13"" Volume=""2"" />
  <Solid3d handle=""14"" Volume=""3"" />
  <PropertySet handle=""15"" Owner=""14"" PropertySetDefinitionName=""PS_Pipes""><Property Name=""HANDLE_PIPE"" DataType=""Text"" Value=""—"" /></PropertySet>
</Drawing>")
        ChooseFile(target, "Open")
        Run("25 21" & vbLf & "E" & vbLf)
        ' Solid 11 gave way to a new solid for part 25, part 21 was added, and solids 13 and 14
        ' were left in place.
        Assert.Equal("— 21 25 solid 13", PartHandles(Read(target)))
        ' The new solid for part 25 carries the full set of values, not only the handle the target
        ' file defined.
        Assert.Equal("0.600m", Solids(Read(target))("25")("DIAMETRO"))
        Assert.Empty(Solids(Current))
    End Sub

    <Fact>
    Public Sub Job9_NewDrawing_HoldsTheSolids()
        Dim target = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString() & ".dwg")
        ChooseFile(target, "Save")
        ' "N" sends the solids to a new drawing saved under the chosen name, so the open document
        ' gets none.
        Run("TO" & vbLf & "N" & vbLf)
        Assert.Equal(11, Solids(Read(target)).Count)
        Assert.Empty(Solids(Current))
    End Sub

    <Fact>
    Public Sub Job10_CancelAtTheSelectionOrTheDestination_AddsNothing()
        Run(ChrW(27) & vbLf)
        Assert.Empty(Solids(Current))
        ' The input ends after "TO", so the destination prompt gets no answer.
        Run("TO" & vbLf)
        Assert.Empty(Solids(Current))
    End Sub

    <Fact>
    Public Sub Job11_PartsWithoutBody_AreListedAfterTheExport()
        Dim output = Run("34 35" & vbLf & "C" & vbLf)
        Assert.Equal("34", PartHandles(Current))
        Assert.Contains("Handle  Dispositivo  Rede", output)
        ' Rows line up under the header: "Handle" and "35" take eight characters with padding and
        ' "Dispositivo" and "D-01" take thirteen.
        Assert.Contains(vbCrLf & "35      D-01         Rede Bueiro", output)
    End Sub

    <Fact>
    Public Sub Job12_Icon_Is16By16()
        Assert.Equal(New Size(16, 16), Manager.Icon.Size)
    End Sub

End Class
