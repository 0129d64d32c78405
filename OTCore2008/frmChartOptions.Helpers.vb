' Helpers for the chart options form that order colour panes, remove plots from the chart template
' and fill a template tree view. AllPlotsOff resets the grid rows, rebuilds the template's plot
' list without plots of one type, and disposes plottables through CleanUpPlotCollection.
' InitializeTemplatesTreeView clears the tree and then calls SetTemplatesTreeView, which walks a
' CDirectoryTree recursively and reports the node whose name matches the requested selection.
Imports VB = Microsoft.VisualBasic

Imports System.Math
Imports System.Runtime.CompilerServices

Imports C1.Win.C1TrueDBGrid
Imports AlbeTix
Imports OTUtility2008
Imports OTGraphs2008
Imports OTIndicators2008
Imports OTVotingEngine2008
Imports ADODB
Imports OTEditor2008

Partial Friend Class frmChartOptions
    Inherits AlbeTix.frmBase

#Region " Event Handlers "

    Private Sub frmPlottable_SettingsChanged()
    End Sub

#End Region

#Region " Main Toolbars, Menu, ContextMenu; Event Handlers "

#End Region

#Region " Chart Options - private sections "

#Region " Chart classes - Wrappers, Constants etc "

    Private Enum EnumPaneType As Integer
        EnumPaneTypePrice = 0
        EnumPaneTypeVolume = 1
        EnumPaneTypeIndicator = 2
    End Enum

    ''' <summary>
    ''' Compares CColorPane objects by the number that follows the first space in the name returned
    ''' by CColorPane.GetChartZonePane.
    ''' </summary>
    Private Class NamesCompare
        Implements IComparer

        ''' <summary>
        ''' Sorts in descending order. For "Pane 3" against "Pane 10", 3 &lt; 10 returns 1, so "Pane
        ''' 10" sorts first. A name with no space is parsed whole, and Convert.ToInt16 throws if the
        ''' text is not numeric or is above 32767.
        ''' </summary>
        Public Function Compare(ByVal x As Object, ByVal y As Object) As Integer Implements System.Collections.IComparer.Compare
            Dim oX As CColorPane
            Dim oY As CColorPane
            Dim sNameX As String
            Dim sNameY As String
            Dim nIndex As Integer
            Dim nValueX As Integer
            Dim nValueY As Integer

            oX = x
            oY = y

            sNameX = CColorPane.GetChartZonePane(oX.ChartZone)
            sNameY = CColorPane.GetChartZonePane(oY.ChartZone)

            nIndex = sNameX.IndexOf(" "c)
            sNameX = sNameX.Substring(nIndex + 1)
            nValueX = Convert.ToInt16(sNameX, 10)

            nIndex = sNameY.IndexOf(" "c)
            sNameY = sNameY.Substring(nIndex + 1)
            nValueY = Convert.ToInt16(sNameY, 10)

            If nValueX < nValueY Then
                Return 1
            ElseIf nValueX > nValueY Then
                Return -1
            Else
                Return 0
            End If
        End Function

        ''' <summary>
        ''' Sorts in ascending order, the reverse of Compare. Any pair that includes a price or
        ''' volume zone counts as equal, so those panes are never parsed as numbered names.
        ''' </summary>
        Private Function CompareColorPaneName(ByVal oX As CColorPane, ByVal oY As CColorPane) As Integer
            Dim sNameX As String
            Dim sNameY As String
            Dim nIndex As Integer
            Dim nValueX As Integer
            Dim nValueY As Integer

            If oX.ChartZone = enuPCDChartZone.enuPCDChartZonePrice Or oX.ChartZone = enuPCDChartZone.enuPCDChartZoneVolume Or _
            oY.ChartZone = enuPCDChartZone.enuPCDChartZonePrice Or oY.ChartZone = enuPCDChartZone.enuPCDChartZoneVolume Then
                Return 0
            Else
                sNameX = CColorPane.GetChartZonePane(oX.ChartZone)
                sNameY = CColorPane.GetChartZonePane(oY.ChartZone)

                nIndex = sNameX.IndexOf(" "c)
                sNameX = sNameX.Substring(nIndex + 1)
                nValueX = Convert.ToInt16(sNameX, 10)

                nIndex = sNameY.IndexOf(" "c)
                sNameY = sNameY.Substring(nIndex + 1)
                nValueY = Convert.ToInt16(sNameY, 10)

                If nValueX > nValueY Then
                    Return 1
                ElseIf nValueX < nValueY Then
                    Return -1
                Else
                    Return 0
                End If
            End If
        End Function
    End Class

    ''' <summary>
    ''' Clears the Enabled flag and sets Index to -1 on every enabled grid row. It then replaces the
    ''' template's plots with clones of the plots to keep. Plots of another type are kept, and so
    ''' are plots of nType whose plottable name contains "Voted Signal".
    ''' </summary>
    Private Sub AllPlotsOff(ByVal nType As enuPlotType, ByVal dtData As DataTable)
        Dim colPlots As CPlotTemplateCollectionCore
        Dim colPlotsNew As CPlotTemplateCollectionCore

        ' Turn off all indicators
        For nRowIndex As Integer = 0 To dtData.Rows.Count - 1
            If CType(dtData.Rows(nRowIndex)("Enabled"), Boolean) Then
                dtData.Rows(nRowIndex)("Enabled") = False
                dtData.Rows(nRowIndex)("Index") = -1
            End If
        Next

        colPlots = New CPlotTemplateCollectionCore
        moTemplate.GetPlots(colPlots)

        colPlotsNew = New CPlotTemplateCollectionCore
        ' Loop through and remove all indicators
        For nRowIndex As Integer = 0 To colPlots.Count - 1
            ' I don't this way of checking is the prettiest, but it is the most sure.
            If colPlots(nRowIndex).Type = nType AndAlso _
                colPlots(nRowIndex).Plottable IsNot Nothing AndAlso _
                InStr(colPlots(nRowIndex).Plottable.Name, "Voted Signal") > 0 Then
                ' Clones are taken before CleanUpPlotCollection disposes plottables in the
                ' original list.
                colPlotsNew.Add(colPlots(nRowIndex).Clone)
            ElseIf colPlots(nRowIndex).Type <> nType Then
                colPlotsNew.Add(colPlots(nRowIndex).Clone)
            End If
        Next
        ' The originals are disposed before the template is updated, so only the cloned list goes
        ' back into moTemplate.
        CleanUpPlotCollection(colPlots)
        ' and add all voted indicators back in.
        UpdateTemplateWithPlotCollection(colPlotsNew)
        CleanUpPlotCollection(colPlotsNew)
    End Sub

    ''' <summary>
    ''' Disposes the plottable of each plot whose plottable name does not contain "Voted Signals".
    ''' Plots with no plottable are skipped.
    ''' </summary>
    Private Sub CleanUpPlotCollection(ByRef colPlots As CPlotTemplateCollectionCore)
        For nIndex As Integer = 0 To colPlots.Count - 1
            If colPlots(nIndex).Plottable IsNot Nothing Then
                If InStr(colPlots(nIndex).Plottable.Name, "Voted Signals") = 0 Then
                    colPlots(nIndex).Plottable.Dispose()
                End If
            End If
        Next

        ' The parameter is ByRef, so this also sets the caller's variable to Nothing.
        colPlots = Nothing
    End Sub

#End Region

    ''' <summary>
    ''' After the build, the selection is the last node whose name matched sSelectedNode, or the
    ''' first top-level node if none matched. If the tree produces no nodes, Nodes.Item(0) throws.
    ''' </summary>
    Friend Shared Sub InitializeTemplatesTreeView(ByVal ctlTreeView As TreeView, ByVal oTree As CDirectoryTree, ByVal sSelectedNode As String, ByRef oSelectedNode As TreeNode)

        ctlTreeView.Nodes.Clear()

        SetTemplatesTreeView(ctlTreeView, Nothing, oTree, sSelectedNode, oSelectedNode)

        If oSelectedNode Is Nothing Then oSelectedNode = ctlTreeView.Nodes.Item(0)
        ctlTreeView.SelectedNode = oSelectedNode

    End Sub

    ''' <summary>
    ''' The root (Parent is Nothing) gets no node of its own, so its children become top-level
    ''' nodes.
    ''' </summary>
    Friend Shared Sub SetTemplatesTreeView(ByVal ctlTreeView As TreeView, ByVal oParentNode As TreeNode, ByVal oTree As CDirectoryTree, ByVal sSelectedNode As String, ByRef oSelectedNode As TreeNode)
        Dim nIndex As Integer
        Dim oNewNode As TreeNode = Nothing

        If oTree.Parent IsNot Nothing Then
            If oParentNode Is Nothing Then
                oNewNode = ctlTreeView.Nodes.Add(oTree.Name)
            Else
                oNewNode = oParentNode.Nodes.Add(oTree.Name)
            End If

            ' The match ignores case. oSelectedNode is ByRef, so a later match overwrites an
            ' earlier one.
            If String.Compare(oTree.Name, sSelectedNode, True) = 0 Then oSelectedNode = oNewNode

            If oTree.IsDirectory = True Then
                oNewNode.ImageIndex = 0
                oNewNode.SelectedImageIndex = 0
                ' A directory node becomes the parent for the items under it and shows image 0.
                oParentNode = oNewNode
            Else
                oNewNode.ImageIndex = 1
                oNewNode.SelectedImageIndex = 1
                ' A non-directory node shows image 1. Any items under it are added beside it,
                ' under its own parent.
                oParentNode = oNewNode.Parent
            End If

            ' The Tag keeps the CDirectoryTree entry, so a selected node leads back to its
            ' template entry.
            oNewNode.Tag = oTree
        End If

        For nIndex = 0 To (oTree.NumItems - 1)
            SetTemplatesTreeView(ctlTreeView, oParentNode, oTree.Item(nIndex), sSelectedNode, oSelectedNode)
        Next nIndex

    End Sub

#End Region

End Class
