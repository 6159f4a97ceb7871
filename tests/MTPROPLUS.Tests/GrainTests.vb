Imports System.IO
Imports System.Windows.Forms
Imports Xunit
Imports MTPRO_PLUS

Public Class GrainTests

    ''' <summary>Unticks CORN as a committed value and ticks BARLEY as a pending edit, as a click leaves it.</summary>
    Private Sub ChangeSelection(ByVal form As Main)
        Dim grid As DataGridView = form.DataGridView_Grain
        form.TabControl.SelectedTab = form.Graindata_tab
        grid.Rows(1).Cells(0).Value = False
        grid.CurrentCell = grid.Rows(0).Cells(0)
        grid.BeginEdit(False)
        CType(grid.CurrentCell, IDataGridViewEditingCell).EditingCellFormattedValue = True
        ' Marking the current cell dirty leaves the tick as an uncommitted edit, the same state a
        ' mouse click leaves it in.
        grid.NotifyCurrentCellDirty(True)
    End Sub

    <Fact>
    Sub SaveChangesStoresTheSelectionAndReloadsIt()
        Dim dir As String = NewTester()
        RunForm(Sub(form)
                    ChangeSelection(form)
                    form.Button_Save_Grains.PerformClick()
                    Assert.Contains("GRAINS ENABLED: Your changes have been saved!", Boxes)
                    Assert.Equal({"4 BARLEY True", "1 CORN False", "6 OATS True", "3 SOYBEANS True", "2 WHEAT True"}, GrainRows(form))
                    ' EEPROM bytes from 64 hold the enabled grain numbers in grid order (BARLEY 4,
                    ' OATS 6, SOYBEANS 3, WHEAT 2) followed by a 0.
                    Assert.Equal(New Byte() {4, 6, 3, 2, 0}, Eeprom(dir).Skip(64).Take(5).ToArray())
                End Sub)
    End Sub

    <Fact>
    Sub SaveChangesNeedsSoftware12()
        ' Version 11 writes a firmware.hex whose version byte is 11, below the 12 that saving
        ' needs.
        Dim dir As String = NewTester(softwareVersion:=11)
        RunForm(Sub(form)
                    Dim before As Byte() = Eeprom(dir)
                    ChangeSelection(form)
                    form.Button_Save_Grains.PerformClick()
                    Assert.Contains("Feature not available!: In order to use this feature you must update your tester to the latest software version!", Boxes)
                    Assert.Equal(before, Eeprom(dir))
                End Sub)
    End Sub

    <Fact>
    Sub AWriteEchoedWronglyIsNotReportedAsSaved()
        Dim dir As String = NewTester()
        RunForm(Sub(form)
                    ' A read-only eeprom.bin means the write cannot change the stored bytes, so
                    ' the echo no longer matches the selection sent and the grid falls back to the
                    ' stored one.
                    File.SetAttributes(Path.Combine(dir, "eeprom.bin"), FileAttributes.ReadOnly)
                    ChangeSelection(form)
                    form.Button_Save_Grains.PerformClick()
                    Assert.DoesNotContain("GRAINS ENABLED: Your changes have been saved!", Boxes)
                    Assert.Equal({"4 BARLEY False", "1 CORN True", "6 OATS True", "3 SOYBEANS True", "2 WHEAT True"}, GrainRows(form))
                End Sub)
    End Sub

End Class
