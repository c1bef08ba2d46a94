' Lets the user choose, row by row, what keynote each Revit element should get, then writes those
' choices into the model. On load, one grid row is built per element from mkElementsLst and from
' SharedVars.UnrelatedKNElements, each tagged with its ElementId, and the keynote tree is filled
' with root entries from SharedVars.kn_NextGenDoc whose children are built only when a node is
' expanded. Double-clicking a tree node stamps every checked row with that choice, rewriting the
' row tag as an "id|value" string and setting keynotesAssigned. Button1 then reads those string
' tags and, inside one transaction on doc, sets or clears each element's keynote parameters before
' closing the form. mkElementsLst and doc have to be assigned before the form is shown, because
' Load and Button1 read them.
Imports Autodesk.Revit.DB
Imports Autodesk.Revit.DB.Electrical
Imports Autodesk.Revit.UI
Imports DevComponents
Imports DevComponents.DotNetBar.SuperGrid

Public Class frm_reconcile

    ''' <summary>
    ''' Supplied by the caller; the Load handler turns each entry into one grid row.
    ''' </summary>
    Public mkElementsLst As List(Of cl_ExistingRevitElements)
    Dim selNode As DevComponents.AdvTree.Node
    Public doc As Document
    ''' <summary>
    ''' Becomes True once assignKeynotes has stamped at least one checked row; Button1 uses it to
    ''' decide whether there is anything to write, and no code here sets it back to False.
    ''' </summary>
    Dim keynotesAssigned = False

    ''' <summary>
    ''' Each row's cells are an empty first value, a display label, the element's current keynote
    ''' number, and at index 3 the pending action, which starts as "Leave Unassigned".
    ''' </summary>
    Private Sub frm_reconcile_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        SharedCode.Logger("Starting Reconcile Form")
        For Each existingElement In mkElementsLst
            ' An empty family name drops the family prefix: element "Generic 200" in category
            ' "Walls" shows as "Generic 200 (Walls)", while with family "Basic Wall" it shows
            ' "Basic Wall - Generic 200 (Walls)".
            If existingElement.FamilyName = "" Then
                Dim buildRow As New DevComponents.DotNetBar.SuperGrid.GridRow("", existingElement.ElementName + " (" + existingElement.Cat + ")", existingElement.KeynoteNo, "Leave Unassigned")
                SuperGridControl1.PrimaryGrid.Rows.Add(buildRow)

            Else
                Dim buildRow As New DevComponents.DotNetBar.SuperGrid.GridRow("", existingElement.FamilyName + " - " + existingElement.ElementName + " (" + existingElement.Cat + ")", existingElement.KeynoteNo, "Leave Unassigned")
                SuperGridControl1.PrimaryGrid.Rows.Add(buildRow)

            End If

            ' Rows.Add has just appended the row, so the last row is the one built above; its Tag
            ' keeps the ElementId so assignKeynotes and Button1 can find the element again.
            Dim addedRow = DirectCast(SuperGridControl1.PrimaryGrid.Rows.Last(), DevComponents.DotNetBar.SuperGrid.GridRow)

            addedRow.Tag = existingElement.ElementID
        Next
        ' Rows for these elements are built the same way, so the grid holds both sources with
        ' nothing marking which list a row came from.
        For Each unrelatedElement In SharedVars.UnrelatedKNElements
            If unrelatedElement.familyname = "" Then
                Dim buildRow As New DevComponents.DotNetBar.SuperGrid.GridRow("", unrelatedElement.ElementName + " (" + unrelatedElement.Cat + ")", unrelatedElement.KeynoteNo, "Leave Unassigned")
                SuperGridControl1.PrimaryGrid.Rows.Add(buildRow)

            Else
                Dim buildRow As New DevComponents.DotNetBar.SuperGrid.GridRow("", unrelatedElement.familyname + " - " + unrelatedElement.ElementName + " (" + unrelatedElement.Cat + ")", unrelatedElement.KeynoteNo, "Leave Unassigned")
                SuperGridControl1.PrimaryGrid.Rows.Add(buildRow)

            End If

            Dim addedRow = DirectCast(SuperGridControl1.PrimaryGrid.Rows.Last(), DevComponents.DotNetBar.SuperGrid.GridRow)

            addedRow.Tag = unrelatedElement.ElementID
        Next

        refreshKBPalletteNew()
        SharedCode.Logger("Finished Loading Reconcile Form")
    End Sub

    Private Sub SuperGridControl1_DragEnter(sender As Object, e As DragEventArgs)

    End Sub

    ''' <summary>
    ''' Applies the tree's selected node to every checked row and unchecks each row as it goes, so a
    ''' later assignment only touches rows checked again. The choice is shown in cell 3 and packed
    ''' into the row tag as "id|value"; Button1 acts only on string tags, so rows never stamped here
    ''' keep their ElementId tag and are left alone.
    ''' </summary>
    Private Sub assignKeynotes()

        Dim checkedflag = False

        For Each buildrow As DevComponents.DotNetBar.SuperGrid.GridRow In SuperGridControl1.PrimaryGrid.Rows
            If buildrow.Checked = True Then

                buildrow.Checked = False
                checkedflag = True
                ' The two fixed nodes are recognised only by the exact markup text given to them
                ' in refreshKBPalletteNew, so the two places have to stay in step.
                If AdvTree_KNTree.SelectedNode.Text = "<b>LEAVE UNASSIGNED</b>" Then

                    buildrow.Cells(3).Value = "Leave Unassigned"
                    ' After an earlier assignment the tag is already "id|value" and only the id
                    ' part is kept; otherwise the ElementId is turned to text. For example
                    ' "12345|A10" becomes "12345|Leave Unassigned".
                    If TypeOf buildrow.Tag Is String Then
                        Dim tagdata = Strings.Split(buildrow.Tag, "|")
                        buildrow.Tag = Nothing
                        buildrow.Tag = tagdata(0) & "|Leave Unassigned"

                    Else
                        Dim tagdata As ElementId = buildrow.Tag
                        buildrow.Tag = Nothing
                        buildrow.Tag = tagdata.ToString & "|Leave Unassigned"

                    End If
                ElseIf AdvTree_KNTree.SelectedNode.Text = "<b>REMOVE KEYNOTE</b>" Then

                    buildrow.Cells(3).Value = "Remove Keynote"
                    If TypeOf buildrow.Tag Is String Then
                        Dim tagdata = Strings.Split(buildrow.Tag, "|")
                        buildrow.Tag = Nothing
                        buildrow.Tag = tagdata(0) & "|Remove Keynote"

                    Else
                        Dim tagdata As ElementId = buildrow.Tag
                        buildrow.Tag = Nothing
                        buildrow.Tag = tagdata.ToString & "|Remove Keynote"

                    End If
                Else

                    ' The grid shows the number and text together, e.g. "A10" & " - Concrete",
                    ' while the tag gets only the number "A10", which is what Button1 writes to
                    ' the element.
                    buildrow.Cells(3).Value = AdvTree_KNTree.SelectedNode.Cells(1).text & AdvTree_KNTree.SelectedNode.Cells(2).text

                    If TypeOf buildrow.Tag Is String Then
                        Dim tagdata = Strings.Split(buildrow.Tag, "|")
                        buildrow.Tag = Nothing
                        buildrow.Tag = tagdata(0) & "|" & (AdvTree_KNTree.SelectedNode.Cells(1).text)
                    Else
                        Dim tagdata As ElementId = buildrow.Tag
                        buildrow.Tag = Nothing
                        buildrow.Tag = tagdata.ToString & "|" & AdvTree_KNTree.SelectedNode.Cells(1).text

                    End If
                End If

            End If
        Next


        ' If no row was checked nothing changes and keynotesAssigned keeps its value.
        If checkedflag = False Then
            System.Windows.MessageBox.Show("To assign a keynote you must first select a row by checking the checkbox.", "MasterKey", System.Windows.MessageBoxButton.OK, System.Windows.MessageBoxImage.Warning)
        Else
            keynotesAssigned = True
        End If

    End Sub

    ''' <summary>
    ''' Rebuilds the tree from scratch: the two fixed action nodes first, then one node per
    ''' SharedVars.kn_NextGenDoc item whose KeynoteParant is "Root". Deeper levels are not loaded
    ''' here; each root gets a placeholder child that BeforeExpand replaces.
    ''' </summary>
    Public Sub refreshKBPalletteNew()
        Dim kbLst = (From vp In SharedVars.kn_NextGenDoc
                    Where vp.KeynoteParant = "Root" Select (vp))
        AdvTree_KNTree.Nodes.Clear()
        AdvTree_KNTree.BeginUpdate()

        'add remove keynote
        Dim remove_node = New DevComponents.AdvTree.Node
        remove_node.Text = "<b>REMOVE KEYNOTE</b>"
        remove_node.Tag = Nothing
        AdvTree_KNTree.Nodes.Add(remove_node)

        'add Leave unassigned
        Dim leave_node As New DevComponents.AdvTree.Node
        leave_node.Text = "<b>LEAVE UNASSIGNED</b>"
        leave_node.Tag = Nothing
        AdvTree_KNTree.Nodes.Add(leave_node)

        For Each nextGenItem As cl_kn_NextGenDoc In kbLst
            Dim nodParent As New DevComponents.AdvTree.Node
            ' The node name and first added cell carry the bare keynote number; the two added
            ' cells are what assignKeynotes reads back as Cells(1) and Cells(2).
            nodParent.Name = nextGenItem.KeynoteNo
            Dim cell1 As New DevComponents.AdvTree.Cell
            cell1.Text = nextGenItem.KeynoteNo
            Dim cell2 As New DevComponents.AdvTree.Cell
            cell2.Text = ""
            ' An empty KeynoteText leaves the second cell blank instead of showing a trailing " -
            ' ".
            If Not nextGenItem.KeynoteText = "" Then cell2.Text = " - " & nextGenItem.KeynoteText
            cell1.Editable = False
            cell1.Tooltip = nextGenItem.KeynoteNo & " - " & nextGenItem.KeynoteText
            cell2.Tooltip = nextGenItem.KeynoteNo & " - " & nextGenItem.KeynoteText
            cell2.Editable = False
            nodParent.Cells.Add(cell1)
            nodParent.Cells.Add(cell2)

            nodParent.Tag = nextGenItem


            Dim rowstatus As String = ""

            ' This empty child makes the node expandable; BeforeExpand clears it before adding the
            ' real children.
            Dim emptyNode As New DevComponents.AdvTree.Node
            nodParent.Nodes.Add(emptyNode)


            If rowstatus = "Out of Sync" Then

                rowstatus = "   Status: " & rowstatus
            ElseIf rowstatus = "In Sync" Then

                rowstatus = "   Status: " & rowstatus
            ElseIf rowstatus = "Duplicate Worksection" Then

                rowstatus = "   Status: " & rowstatus
            ElseIf rowstatus = "Keynote Deleted" Then

                rowstatus = "   Status: " & rowstatus


            End If
            ' The provider is kept on the keynote item too, so the data item and its tree node
            ' point at each other through superToolTipProv and Tag.
            Dim newToolTipProv As New NodeSuperTooltipProvider(nodParent)
            nextGenItem.superToolTipProv = newToolTipProv
            nodParent.Tag = nextGenItem


            AdvTree_KNTree.Nodes.Add(nodParent)
        Next
        AdvTree_KNTree.EndUpdate()
    End Sub

    ''' <summary>
    ''' Rebuilds a node's children on every expand, replacing what was there, so they follow the
    ''' current SharedVars.kn_NextGenDoc. Nothing is rebuilt while SharedVars.Searching is True, and
    ''' any exception is swallowed without setting Cancel, so the expand still goes ahead with the
    ''' existing children.
    ''' </summary>
    Private Sub AdvTree_KNTree_BeforeExpand(sender As Object, e As DevComponents.AdvTree.AdvTreeNodeCancelEventArgs) Handles AdvTree_KNTree.BeforeExpand
        Try
            If SharedVars.Searching = False Then


                Dim nodParent = e.Node
                Dim group_dr = DirectCast(nodParent.Tag, cl_kn_NextGenDoc)

                ' An item whose KeynoteStatus is "DuplicateWS" gets one blue message child in
                ' place of its keynotes.
                If group_dr.KeynoteStatus = "DuplicateWS" Then
                    nodParent.Nodes.Clear()
                    Dim emptyNode As New DevComponents.AdvTree.Node
                    Dim emptyCell As New DevComponents.AdvTree.Cell
                    emptyCell.Text = "Duplicate – Either remove or renumber section in NG2"
                    emptyCell.Text = emptyCell.Text.Replace(emptyCell.Text, "<font color='blue'>" & emptyCell.Text & "</font>")
                    emptyCell.Editable = False
                    emptyNode.Cells.Add(emptyCell)

                    nodParent.Nodes.Add(emptyNode)

                Else

                    ' Children are the items whose KeynoteParant equals this node's KeynoteNo; the
                    ' query is deferred and runs when the loop below enumerates it.
                    Dim kblst_itms = (From vp In SharedVars.kn_NextGenDoc
                                  Where vp.KeynoteParant = group_dr.KeynoteNo
                                   Select (vp))

                    nodParent.Nodes.Clear()

                    For Each dr In kblst_itms
                        Dim childNode As New DevComponents.AdvTree.Node


                        ' Deleted keynotes get no node, so they are never offered as choices.
                        If dr.KeynoteDeleted = True Then

                        Else
                            childNode.Name = dr.KeynoteNo
                            Dim cell1 As New DevComponents.AdvTree.Cell
                            cell1.Text = dr.KeynoteNo
                            Dim cell2 As New DevComponents.AdvTree.Cell
                            cell2.Text = ""
                            If Not dr.KeynoteText = "" Then cell2.Text = " - " & dr.KeynoteText.ToString
                            cell1.Editable = False

                            ' Only under a "WS" parent is the text cell explicitly locked; the
                            ' number cell is locked for every child.
                            If group_dr.KeynoteType = "WS" Then cell2.Editable = False
                            cell1.Tooltip = dr.KeynoteNo & " - " & dr.KeynoteText
                            cell2.Tooltip = dr.KeynoteNo & " - " & dr.KeynoteText
                            childNode.Cells.Add(cell1)
                            childNode.Cells.Add(cell2)


                            Try
                                'add keynote child if worksection
                                If group_dr.KeynoteType = "WS" Then
                                    ' Under a "WS" parent, a child that has children of its own
                                    ' gets a placeholder so it can be expanded; expanding it runs
                                    ' this handler again with that child as the parent.
                                    Dim kblst2_itms = (From vp In SharedVars.kn_NextGenDoc
                                                       Where vp.KeynoteParant = dr.KeynoteNo
                                                       Select (vp))

                                    If kblst2_itms.Count > 0 Then
                                        Dim subchildNode As New DevComponents.AdvTree.Node
                                        childNode.Nodes.Add(subchildNode)

                                    End If
                                End If

                                childNode.Tag = dr


                                Dim rowstatus As String = ""
                                If rowstatus = "Out of Sync" Then

                                    rowstatus = "   Status: " & rowstatus
                                ElseIf rowstatus = "In Sync" Then

                                    rowstatus = "   Status: " & rowstatus
                                ElseIf rowstatus = "Duplicate Worksection" Then

                                    rowstatus = "   Status: " & rowstatus
                                ElseIf rowstatus = "Keynote Deleted" Then

                                    rowstatus = "   Status: " & rowstatus
                                End If
                                Dim newToolTipProv As New NodeSuperTooltipProvider(childNode)
                                dr.superToolTipProv = newToolTipProv


                                If group_dr.KeynoteType = "Clause" Or group_dr.KeynoteType = "UserRoot" Then
                                    Dim kbDate As String = ""
                                    Try
                                        kbDate = dr.dateModified
                                        kbDate = kbDate.Replace("T", " ")
                                        Dim index2 As Integer = kbDate.IndexOf("+")
                                        If index2 > -1 Then
                                            kbDate = kbDate.Remove(index2, kbDate.Length)
                                        End If
                                    Catch ex As Exception

                                    End Try

                                Else

                                End If

                                childNode.Tag = (dr) 'THIS ASSIGNS A DR TO THE NODETAG

                            Catch ex As Exception
                                ' An error here is reported through shared_Error, and the child is
                                ' still added below because the Add sits outside this Try.
                                shared_Error.errorReport(ex)
                            End Try

                            If group_dr.KeynoteType = "Clause" Or group_dr.KeynoteType = "UserRoot" Then
                            Else
                            End If

                            nodParent.Nodes.Add(childNode)
                        End If
                    Next
                End If

            End If
        Catch ex As Exception
        End Try


    End Sub


    Private Sub AdvTree_KNTree_NodeMouseDown(sender As Object, e As DevComponents.AdvTree.TreeNodeMouseEventArgs) Handles AdvTree_KNTree.NodeMouseDown
        selNode = e.Node
    End Sub
    ''' <summary>
    ''' Counts rows whose action cell reads exactly "Remove Keynote". With three rows set to remove,
    ''' one set to "A10" and one untouched, it returns 3.
    ''' </summary>
    Private Function getremovedCount() As Integer
        Dim remCount As Integer = 0
        For Each buildrow As DevComponents.DotNetBar.SuperGrid.GridRow In SuperGridControl1.PrimaryGrid.Rows
            If buildrow.Cells(3).Value = "Remove Keynote" Then

                remCount = remCount + 1
            End If

        Next
        Return remCount
    End Function
    ''' <summary>
    ''' Asks before exiting when keynotesAssigned is False, asks for confirmation when any row is
    ''' set to remove, then writes every stamped row in one transaction and closes the form.
    ''' </summary>
    Private Sub Button1_Click(sender As Object, e As EventArgs) Handles Button1.Click

        If keynotesAssigned = False Then
            Dim exitResult = System.Windows.MessageBox.Show("No changes were assigned. Do want to exit?", "MasterKey", System.Windows.MessageBoxButton.YesNo, System.Windows.MessageBoxImage.Warning)

            If exitResult = System.Windows.MessageBoxResult.Yes Then
                Me.Close()
                Exit Sub

            Else
                Exit Sub
            End If
        End If
        Dim remCount = getremovedCount()

        ' The confirmation appears only when the removal count is above zero; a run that only
        ' assigns numbers goes straight to the transaction.
        If remCount > 0 Then
            Dim result2 = System.Windows.MessageBox.Show("You are about to Remove and/or Assign " & remCount.ToString & " Keynotes.  Are you sure you want to do this?", "Remove/Assign Keynotes", System.Windows.MessageBoxButton.OKCancel, System.Windows.MessageBoxImage.Warning)


            If result2 = System.Windows.MessageBoxResult.Cancel Then
                Exit Sub
            End If
        End If

        ' Revit accepts model changes only inside a started transaction; every row shares this
        ' one, so all writes are committed together below.
        Dim t = New Transaction(doc, "Assign Keynote")
        t.Start()


        For Each buildrow As DevComponents.DotNetBar.SuperGrid.GridRow In SuperGridControl1.PrimaryGrid.Rows
            ' Only rows stamped by assignKeynotes hold a string tag; rows still holding an
            ' ElementId fall through untouched.
            If TypeOf buildrow.Tag Is String Then
                Dim tagdata = Strings.Split(buildrow.Tag, "|")
                Dim keynoteData As String = ""
                ' Traced: "12345|Leave Unassigned" jumps to skipme, "12345|Remove Keynote" writes
                ' an empty value, and "12345|A10" writes "A10".
                If tagdata(1) = "Leave Unassigned" Then
                    GoTo skipme
                ElseIf tagdata(1) = "Remove Keynote" Then
                    keynoteData = ""
                Else
                    keynoteData = tagdata(1)
                End If

                ' The id text is converted to Integer to rebuild the ElementId that assignKeynotes
                ' turned into text.
                Dim id As Integer = tagdata(0)
                Dim revitElement As Element = doc.GetElement(New ElementId(id))
                Try


                    ' An empty value also calls SharedCode.writeElementGUIDData with empty
                    ' arguments for the element before its keynote parameters are cleared.
                    If keynoteData = "" Then
                        Call SharedCode.writeElementGUIDData("", "", revitElement, "", "")

                    End If
                    ' KEYNOTE_PARAM and KEYNOTE_NUMBER are each set in their own Try, so a failure
                    ' on one, such as the element lacking that parameter, does not stop the other
                    ' or the remaining rows.
                    Try
                        revitElement.Parameter(BuiltInParameter.KEYNOTE_PARAM).Set(keynoteData)

                    Catch ex As Exception

                    End Try
                    Try
                        revitElement.Parameter(BuiltInParameter.KEYNOTE_NUMBER).Set(keynoteData)

                    Catch ex As Exception


                    End Try

                Catch ex As Exception

                End Try

skipme:
            Else


            End If


        Next

        ' Commit keeps every change made in the loop; the form then closes.
        t.Commit()
        Me.Close()
    End Sub

    ''' <summary>
    ''' Checks every row, so the next assignment applies to the whole grid.
    ''' </summary>
    Private Sub Button2_Click(sender As Object, e As EventArgs) Handles Button2.Click
        For Each buildrow As DevComponents.DotNetBar.SuperGrid.GridRow In SuperGridControl1.PrimaryGrid.Rows
            buildrow.Checked = True
        Next
    End Sub

    ''' <summary>
    ''' Unchecks every row, leaving nothing for the next assignment.
    ''' </summary>
    Private Sub Button3_Click(sender As Object, e As EventArgs) Handles Button3.Click
        For Each buildrow As DevComponents.DotNetBar.SuperGrid.GridRow In SuperGridControl1.PrimaryGrid.Rows
            buildrow.Checked = False
        Next
    End Sub

    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        SharedCode.Logger("New Form")
    End Sub


    ''' <summary>
    ''' Double-clicking is how a tree choice reaches the checked rows.
    ''' </summary>
    Private Sub AdvTree_KNTree_NodeDoubleClick(sender As Object, e As DevComponents.AdvTree.TreeNodeMouseEventArgs) Handles AdvTree_KNTree.NodeDoubleClick
        assignKeynotes()

    End Sub

    Private Sub AdvTree_KNTree_BeforeNodeDrop(sender As Object, e As DevComponents.AdvTree.TreeDragDropEventArgs) Handles AdvTree_KNTree.BeforeNodeDrop


    End Sub


    ''' <summary>
    ''' Closes without starting a transaction, so any pending choices are not written.
    ''' </summary>
    Private Sub Button4_Click(sender As Object, e As EventArgs) Handles Button4.Click
        Me.Close()
    End Sub

    ''' <summary>
    ''' Cancels a drag from the tree unless at least one grid row is selected; this test uses row
    ''' selection, not the checkboxes that assignKeynotes reads.
    ''' </summary>
    Private Sub AdvTree_KNTree_BeforeNodeDragStart(sender As Object, e As DevComponents.AdvTree.AdvTreeNodeCancelEventArgs) Handles AdvTree_KNTree.BeforeNodeDragStart

        Dim checkedflag = False
        For Each buildrow As DevComponents.DotNetBar.SuperGrid.GridRow In SuperGridControl1.PrimaryGrid.Rows
            If buildrow.IsSelected = True Then
                checkedflag = True
                Exit For
            End If
        Next

        If checkedflag = False Then
            e.Cancel = True
            MsgBox("To assign a keynote you must first select a row by checking the checkbox.")
        End If

    End Sub

    ''' <summary>
    ''' Turns the grid selection into checks so assignKeynotes will act on those rows; rows already
    ''' checked stay checked.
    ''' </summary>
    Private Sub Button5_Click(sender As Object, e As EventArgs) Handles Button5.Click

        For Each buildrow As DevComponents.DotNetBar.SuperGrid.GridRow In SuperGridControl1.PrimaryGrid.Rows

            If buildrow.IsSelected = True Then

                buildrow.Checked = True
            End If
        Next

    End Sub
End Class
