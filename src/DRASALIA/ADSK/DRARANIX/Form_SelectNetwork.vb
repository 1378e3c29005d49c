Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.Civil.DatabaseServices

Namespace DRASALIA.ADSK.DRARANIX
Public Class Form_SelectNetwork

    ' Campo público para acessar as redes selecionadas de outros formulários
    Public Shared SelectedNetworks As New Dictionary(Of String, List(Of ObjectId))

    Private Sub Form_SelectNetwork_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' A form closed without Exportar leaves nothing chosen, not the choice of an earlier run.
        SelectedNetworks.Clear()
        Try
            ' Limpa a treeview
            TV_Networks.Nodes.Clear()

            ' Cria o node pai "Redes"
            Dim parentNode As New TreeNode("Redes")

            Using tr As Transaction = Manager.AcadDatabase.TransactionManager.StartTransaction

                ' Carrega todas as redes de pipe do desenho
                For Each objId As ObjectId In Manager.CivilDoc.GetPipeNetworkIds()
                    ' Ids that do not open as a Network are skipped rather than listed.
                    Dim pipeNetwork As Network = TryCast(tr.GetObject(objId, OpenMode.ForRead), Network)

                    If pipeNetwork IsNot Nothing Then
                        ' Cria node filho com o nome da rede
                        Dim networkNode As New TreeNode(pipeNetwork.Name) With {
                        .Tag = pipeNetwork.ObjectId,
                        .ImageIndex = 0
                    }

                        ' Adiciona ao node pai
                        parentNode.Nodes.Add(networkNode)
                    End If
                Next

                ' Adiciona o node pai à TreeView
                TV_Networks.Nodes.Add(parentNode)

                ' Expande todos os nodes
                TV_Networks.ExpandAll()

                tr.Commit()
            End Using

        Catch ex As Exception
            ' An error before the root is added leaves the tree empty, and Export then stores
            ' nothing.
            MessageBox.Show("Erro ao carregar redes: " & ex.Message, "Erro", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    Private Sub Btn_Cancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Btn_Cancel.Click
        Me.Close()
    End Sub

    Private Sub TV_Networks_AfterCheck(ByVal sender As Object, ByVal e As TreeViewEventArgs) Handles TV_Networks.AfterCheck
        ' Desabilita temporariamente o evento para evitar recursão
        RemoveHandler TV_Networks.AfterCheck, AddressOf TV_Networks_AfterCheck

        Try
            ' Seleciona ou desseleciona todos os nodes filhos quando o node pai é marcado/desmarcado
            SetNodeCheckedRecursive(e.Node, e.Node.Checked)

            ' Se o node pai foi modificado, atualiza o estado dos parents
            If e.Node.Parent IsNot Nothing Then
                UpdateParentNodeCheckedState(e.Node.Parent)
            End If

        Finally
            ' Reabilita o evento
            AddHandler TV_Networks.AfterCheck, AddressOf TV_Networks_AfterCheck
        End Try
    End Sub

    Private Sub SetNodeCheckedRecursive(ByVal node As TreeNode, ByVal checked As Boolean)
        For Each childNode As TreeNode In node.Nodes
            childNode.Checked = checked
            SetNodeCheckedRecursive(childNode, checked)
        Next
    End Sub

    Private Sub UpdateParentNodeCheckedState(ByVal parent As TreeNode)
        Dim allChecked As Boolean = parent.Nodes.Cast(Of TreeNode).All(Function(n) n.Checked)
        Dim anyChecked As Boolean = parent.Nodes.Cast(Of TreeNode).Any(Function(n) n.Checked)

        ' A parent stays checked only while every child is checked. Unchecking one of three
        ' networks unchecks "Redes" without touching the other two, because the handler is
        ' detached.
        parent.Checked = allChecked

        ' Recursivamente atualiza os parents acima
        If parent.Parent IsNot Nothing Then
            UpdateParentNodeCheckedState(parent.Parent)
        End If
    End Sub

    Private Sub Btn_Export_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Btn_Export.Click
        ' Limpa as seleções anteriores
        SelectedNetworks.Clear()

        ' Verifica se o TreeView tem nodes
        If TV_Networks.Nodes.Count > 0 Then
            ' Load adds exactly one root, "Redes", so only Nodes(0) is read.
            Dim parentNode As TreeNode = TV_Networks.Nodes(0)

            ' Percorre todos os nodes filhos (redes)
            For Each networkNode As TreeNode In parentNode.Nodes
                ' Obtém o ObjectId da rede principal (que está no Tag do TreeNode)
                Dim mainNetworkId As ObjectId = CType(networkNode.Tag, ObjectId)

                ' Verifica se o network parent está marcado
                If networkNode.Checked Then
                    ' Se o parent está marcado, TODAS as redes intersectadas (children) devem ser incluídas

                    ' Cria uma lista para armazenar todos os children intersectados
                    Dim allNetworkIds As New List(Of ObjectId)

                    ' Adiciona TODAS as redes intersectadas (children)
                    For Each childNode As TreeNode In networkNode.Nodes
                        If childNode.Tag IsNot Nothing Then
                            allNetworkIds.Add(CType(childNode.Tag, ObjectId))
                        End If
                    Next

                    ' Armazena os children intersectados no dictionary
                    ' Sem children, armazena apenas a rede principal
                    If allNetworkIds.Count = 0 Then
                        ' The tree built in Load gives network nodes no children, so each checked
                        ' network stores a one-element list holding its own ObjectId.
                        allNetworkIds.Add(mainNetworkId)
                    End If
                    ' The key is the node text, which is the network name, so two networks with
                    ' the same name share one entry and the later one replaces the earlier.
                    SelectedNetworks(networkNode.Text) = allNetworkIds
                Else
                    ' Se o parent NÃO está marcado, verifica os children
                    ' Cria uma lista para armazenar apenas os children marcados
                    Dim selectedChildIds As New List(Of ObjectId)

                    ' Verifica cada rede filha
                    For Each childNode As TreeNode In networkNode.Nodes
                        ' With the tree from Load, network nodes have no children, so an unchecked
                        ' network adds nothing.
                        If childNode.Checked AndAlso childNode.Tag IsNot Nothing Then
                            ' Adiciona apenas os children marcados (sem o parent)
                            selectedChildIds.Add(CType(childNode.Tag, ObjectId))
                        End If
                    Next

                    ' Armazena apenas os children marcados no dictionary
                    ' Não armazena o parent se ele não está marcado
                    If selectedChildIds.Count > 0 Then
                        SelectedNetworks(networkNode.Text) = selectedChildIds
                    End If
                End If
            Next
        End If

        ' Fecha o formulário
        Me.Close()
    End Sub

End Class
End Namespace
