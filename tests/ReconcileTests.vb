Imports Autodesk.Revit.DB
Imports Autodesk.Revit.UI
Imports DevComponents.AdvTree
Imports MasterKeyver2_2019
Imports Xunit

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' The tests run one after another because each one runs the command, which refills the SharedVars
''' module, and each searches Application.OpenForms.
''' </summary>
Public Class ReconcileTests

    ' Starts the add-in through the example host on the sample model, runs check on the dialog
    ' while it is shown, and returns whether the dialog was closed by then (if not, it and any
    ' message box are closed).
    Private Shared Function ShowDialog(check As Action(Of frm_reconcile), Optional ByRef result As Result = Nothing) As Boolean
        Dim failure As Runtime.ExceptionServices.ExceptionDispatchInfo = Nothing
        Dim closedByCheck = True
        ' Both are Windows Forms timers, so their Tick events run on the UI thread inside the
        ' dialog's modal loop while RunCommands is blocked in ShowDialog.
        Dim checkTimer As New Timer With {.Interval = 50}
        Dim closeTimer As New Timer With {.Interval = 500}
        AddHandler checkTimer.Tick,
            Sub()
                ' The check timer stops at once so the check runs only once. The close timer
                ' starts before the check, so the forms are still closed 500 ms later even if the
                ' check itself blocks.
                checkTimer.Stop()
                closeTimer.Start()
                Try
                    check(Application.OpenForms.OfType(Of frm_reconcile).First(Function(f) f.Visible))
                Catch ex As Exception
                    ' A throw inside Tick would land in the dialog's message loop, so the
                    ' exception is kept and rethrown after RunCommands returns, with its original
                    ' stack trace.
                    failure = Runtime.ExceptionServices.ExceptionDispatchInfo.Capture(ex)
                End Try
            End Sub
        ' A message box left open by the check is closed too.
        AddHandler closeTimer.Tick,
            Sub()
                closeTimer.Stop()
                ' Reaching this tick means the dialog was still open 500 ms after the check began.
                closedByCheck = False
                ' The forms are snapshotted with ToArray because closing a form changes OpenForms
                ' during the loop. Reverse closes the most recently opened forms first.
                For Each openForm In Application.OpenForms.Cast(Of Form).Reverse().ToArray()
                    openForm.Close()
                Next
            End Sub
        checkTimer.Start()
        result = RevitHost.RunCommands(RevitHost.OpenModel(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "SampleModel.txt")))
        ' Disposing the timers stops a pending close timer from closing the next test's dialog.
        checkTimer.Dispose()
        closeTimer.Dispose()
        failure?.Throw()
        Return closedByCheck
    End Function

    Private Shared Function KeynoteNode(frm As frm_reconcile, name As String) As Node
        ' Only top-level nodes are searched, and First throws when no node has that Name.
        Return frm.AdvTree_KNTree.Nodes.Cast(Of Node).First(Function(n) n.Name = name)
    End Function

    <Fact>
    Public Sub Start_ListsElementsWithNoOrUnknownKeynoteAndTheLibrarysTopKeynotes()
        Dim rows As String() = Nothing
        Dim topNodes As String() = Nothing
        Dim result As Result
        ShowDialog(Sub(frm)
                       ' GridRow.Cells skips the check-box column, so indexes 1 to 3 hold the
                       ' element, its keynote and the chosen action.
                       rows = frm.SuperGridControl1.PrimaryGrid.Rows.Select(Function(r) $"{r.Cells(1).Value}|{r.Cells(2).Value}|{r.Cells(3).Value}").ToArray()
                       topNodes = frm.AdvTree_KNTree.Nodes.Cast(Of Node).Select(Function(n) n.Text & n.Name).ToArray()
                   End Sub, result)

        Assert.Equal(Result.Succeeded, result)
        ' The door has keynote Z99, which the library lacks, so it is listed with its keynote. The
        ' other three have no keynote and show an empty middle field.
        Assert.Equal({"Basic Wall - Brick 290 (Walls)||Leave Unassigned",
                      "Casement - 1200 x 1200 (Windows)||Leave Unassigned",
                      "Plaster (Materials)||Leave Unassigned",
                      "Single Flush - 915 x 2134 (Doors)|Z99|Leave Unassigned"}, rows)
        ' Text & Name gives the bold action nodes, whose Name is empty, then the library's
        ' top-level keynotes, whose Text is empty and whose Name is the keynote number.
        Assert.Equal({"<b>REMOVE KEYNOTE</b>", "<b>LEAVE UNASSIGNED</b>", "F", "M", "U"}, topNodes)
    End Sub

    <Fact>
    Public Sub Expanding_LoadsChildrenHidingDeletedAndMarkingDuplicatedWorksections()
        ShowDialog(Sub(frm)
                       Dim finishes = KeynoteNode(frm, "F")
                       ' Expand raises the tree's BeforeExpand, which the dialog handles to load
                       ' the children on demand.
                       finishes.Expand()
                       Dim children = finishes.Nodes.Cast(Of Node).ToList()
                       Assert.Equal({"F10", "F20"}, children.Select(Function(n) n.Name))
                       Assert.Equal("F10 - Floor tiling", children(0).Cells(1).Text & children(0).Cells(2).Text)
                       ' Only the clause with children of its own gets an expand arrow.
                       Assert.Equal(1, children(0).Nodes.Count)
                       Assert.Equal(0, children(1).Nodes.Count)
                       children(0).Expand()
                       Assert.Equal({"F10.1"}, children(0).Nodes.Cast(Of Node).Select(Function(n) n.Name))

                       Dim masonry = KeynoteNode(frm, "M")
                       masonry.Expand()
                       Assert.Equal(1, masonry.Nodes.Count)
                       ' M's worksection is held twice in the library, so its only child shows
                       ' this notice in its number cell.
                       Assert.Equal("<font color='blue'>Duplicate – Either remove or renumber section in NG2</font>", DirectCast(masonry.Nodes(0), Node).Cells(1).Text)
                   End Sub)
    End Sub

    <Fact>
    Public Sub CheckButtons_CheckAllUncheckAllAndCheckSelectedRows()
        ShowDialog(Sub(frm)
                       Dim rows = frm.SuperGridControl1.PrimaryGrid.Rows
                       ' Button2 ticks every row and Button3 clears them. Button5 then ticks only
                       ' the selected rows. Grid row 2 is the third row, Plaster, which gives
                       ' {False, False, True, False}.
                       frm.Button2.PerformClick()
                       Assert.All(rows, Sub(r) Assert.True(r.Checked))
                       frm.Button3.PerformClick()
                       Assert.All(rows, Sub(r) Assert.False(r.Checked))
                       frm.SuperGridControl1.ClearSelection()
                       frm.SuperGridControl1.Rows(2).Selected = True
                       frm.Button5.PerformClick()
                       Assert.Equal({False, False, True, False}, rows.Select(Function(r) r.Checked))
                   End Sub)
    End Sub

    <Fact>
    Public Sub Cancel_ClosesTheDialog()
        ' Cancel closes the dialog before the 500 ms close timer fires, so ShowDialog returns
        ' True.
        Assert.True(ShowDialog(Sub(frm) frm.Button4.PerformClick()))
    End Sub

    <Fact>
    Public Sub DragStart_GoesAheadWhenAGridRowIsSelected()
        ShowDialog(Sub(frm)
                       ' This stays Nothing if BeforeNodeDragStart is never raised, and
                       ' Assert.False then fails.
                       Dim cancelled As Boolean? = Nothing
                       AddHandler frm.AdvTree_KNTree.BeforeNodeDragStart, Sub(sender, e) cancelled = e.Cancel
                       frm.SuperGridControl1.ClearSelection()
                       frm.SuperGridControl1.Rows(1).Selected = True
                       ' OnItemDrag is protected, so it is invoked through reflection. Virtual
                       ' dispatch still reaches the stub's override, which raises
                       ' BeforeNodeDragStart with Casement's row selected.
                       GetType(TreeView).GetMethod("OnItemDrag", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).
                           Invoke(frm.AdvTree_KNTree, {New ItemDragEventArgs(MouseButtons.Left, KeynoteNode(frm, "F"))})
                       Assert.False(cancelled)
                   End Sub)
    End Sub

    <Fact>
    Public Sub RemoveKeynote_ClearsTheLinkParametersThatTheElementHas()
        ' The element has only two of the four link parameters, so the write must skip the missing
        ' two without failing.
        Dim revitElement As New ElementType
        For Each name In {"Keynote GUID", "Keynote No"}
            revitElement.Parameters(name) = New Parameter
            revitElement.Parameters(name).Set("linked")
        Next

        ' Empty strings are what clear an element's keynote link.
        SharedCode.writeElementGUIDData("", "", revitElement, "", "")

        Assert.Equal("", revitElement.LookupParameter("Keynote GUID").AsString())
        Assert.Equal("", revitElement.LookupParameter("Keynote No").AsString())
    End Sub

End Class
