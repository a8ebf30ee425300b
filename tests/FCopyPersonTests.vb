Imports GarlaRen

''' <summary>
''' Drives the copy dialog end to end against a seeded in-memory database and checks which rights
''' rows it writes, including the cases where it must write nothing.
''' </summary>
Public Class FCopyPersonTests

    ''' <summary>
    ''' Person 1 (PNR 0000001) has two areas, one office and one cost centre; PNR 0000002 and 0000003
    ''' are only in the personnel records, 0000003 is already SYBERA person 2.
    ''' </summary>
    Private Shared Function CreateDatabase() As TestDatabase
        Dim db As New TestDatabase()
        db.Execute("INSERT INTO T_FMS_PERSON (PNR,DVERNR,IDENT,ORGBEZ) VALUES ('0000001',1,'Maier Anna','ABT 1  '), ('0000002',1,'Huber Karl','ABT 2  '), ('0000003',1,'Berger Eva','ABT 3')")
        db.Execute("INSERT INTO T_SYBERA_PERSONEN (ID,IPA_PNR,IPA_DVERNR,IPA_ORGBEZ) VALUES (1,'0000001',1,'ABT 1'), (2,'0000003',1,'ABT 3')")
        db.Execute("INSERT INTO T_SYBERA_BEREICHE (ID,NAME) VALUES (1,'Einkauf'), (2,'Lager'), (3,'Verkauf')")
        ' The highest area assignment ID is 5, so the copies are expected as 6 and 7; in the same
        ' way the copied office expects ID 4 and its assignment ID 5.
        db.Execute("INSERT INTO T_SYBERA_ZUW_BEREICHE (ID,BER_ID,PERS_ID) VALUES (1,1,1), (2,2,1), (5,3,2)")
        db.Execute("INSERT INTO T_SYBERA_DIENSTSTELLEN (ID,ORGBEZ) VALUES (3,'ABT 9')")
        db.Execute("INSERT INTO T_SYBERA_ZUW_DIENSTSTELLEN (ID,DSTNRK_ID,PERS_ID) VALUES (4,3,1)")
        db.Execute("INSERT INTO T_SYBERA_ZUW_PERS_KOSTEN (REFPERSID,KOSTEN_ID) VALUES (1,'K100')")
        Return db
    End Function

    ''' <summary>
    ''' Opens the dialog as ucSYBERA does, chooses the target PNR (none when Nothing) and clicks
    ''' Kopieren; every message box is closed and its caption and text collected.
    ''' </summary>
    Private Shared Function CopyTo(ByVal db As TestDatabase, ByVal targetPnr As String, ByVal messages As List(Of String)) As DialogResult
        ' Person ID 1 is the source whose rows the assertions expect to find copied.
        Dim f As New FCopyPerson(db.DataSource, "1")
        f.StartPosition = FormStartPosition.CenterParent
        ' A Windows Forms timer ticks on the UI thread, also inside the nested loops of ShowDialog
        ' and of message boxes, so it can close boxes that would otherwise block the test.
        Dim closer As New Timer With {.Interval = 100}
        AddHandler closer.Tick, Sub()
                                    ' The list is snapshotted because closing a form changes
                                    ' OpenForms while it is being enumerated.
                                    For Each other As Form In Application.OpenForms.Cast(Of Form)().Where(Function(o) o IsNot f).ToList()
                                        messages.Add(other.Text)
                                        other.Close()
                                    Next
                                End Sub
        ' Shown fires once the modal loop runs, so the click happens while the dialog is live.
        AddHandler f.Shown, Sub()
                                Dim cbo As ComboBox = f.Controls("cboTarget")
                                If targetPnr IsNot Nothing Then
                                    ' FindIndex gives -1 when no row has that PNR, which leaves
                                    ' nothing selected.
                                    cbo.SelectedIndex = cbo.Items.Cast(Of DataRowView)().ToList().FindIndex(Function(r) r("PNR") = targetPnr)
                                End If
                                CType(f.Controls("cmdCopy"), Button).PerformClick()
                                ' If the click left the dialog open, closing it makes ShowDialog
                                ' return Cancel.
                                If f.Visible Then f.Close()
                            End Sub
        closer.Start()
        Try
            Return f.ShowDialog()
        Finally
            closer.Dispose()
            f.Dispose()
        End Try
    End Function

    <Fact>
    Public Sub CopiesAreasOfficesAndCostCentresToTheChosenPerson()
        Using db As TestDatabase = CreateDatabase()
            Dim messages As New List(Of String)
            Assert.Equal(DialogResult.OK, CopyTo(db, "0000002", messages))
            Assert.Equal({"Person kopieren..."}, messages)
            ' The new person ID 3 follows the maximum of 2, and the trailing blanks of 'ABT 2  '
            ' are expected to be trimmed.
            Assert.Equal(1, db.Count("T_SYBERA_PERSONEN", "ID=3 AND IPA_PNR='0000002' AND IPA_DVERNR=1 AND IPA_ORGBEZ='ABT 2'"))
            Assert.Equal(1, db.Count("T_SYBERA_ZUW_BEREICHE", "ID=6 AND BER_ID=1 AND PERS_ID=3"))
            Assert.Equal(1, db.Count("T_SYBERA_ZUW_BEREICHE", "ID=7 AND BER_ID=2 AND PERS_ID=3"))
            Assert.Equal(1, db.Count("T_SYBERA_DIENSTSTELLEN", "ID=4 AND ORGBEZ='ABT 9'"))
            Assert.Equal(1, db.Count("T_SYBERA_ZUW_DIENSTSTELLEN", "ID=5 AND DSTNRK_ID=4 AND PERS_ID=3"))
            Assert.Equal(1, db.Count("T_SYBERA_ZUW_PERS_KOSTEN", "REFPERSID=3 AND KOSTEN_ID='K100'"))
            ' The seed has 5 rows and the copy adds 4 (two areas, one office, one cost centre), so
            ' no further rows were added.
            Assert.Equal(9, db.Count("T_SYBERA_ZUW_BEREICHE") + db.Count("T_SYBERA_ZUW_DIENSTSTELLEN") + db.Count("T_SYBERA_ZUW_PERS_KOSTEN"))
        End Using
    End Sub

    <Fact>
    Public Sub WritesNothingWithoutTargetOrForAPersonWhoAlreadyHasRights()
        Using db As TestDatabase = CreateDatabase()
            ' Both runs share one database, so the first run must leave it unchanged for the
            ' second to start from the seed.
            For Each target As String In {Nothing, "0000003"}
                Dim messages As New List(Of String)
                Assert.Equal(DialogResult.Cancel, CopyTo(db, target, messages))
                Assert.Equal({"Person kopieren..."}, messages)
            Next
            AssertNothingWritten(db)
        End Using
    End Sub

    <Fact>
    Public Sub RollsBackTheWholeCopyWhenAStepFails()
        Using db As TestDatabase = CreateDatabase()
            ' Without this table a step of the copy fails, and the whole copy must be undone.
            db.Execute("DROP TABLE T_SYBERA_ZUW_PERS_KOSTEN")
            Dim messages As New List(Of String)
            Assert.Equal(DialogResult.Cancel, CopyTo(db, "0000002", messages))
            ' Only a box captioned with the form's name appears, with no success message.
            Assert.Equal({"FCopyPerson"}, messages)
            AssertNothingWritten(db)
        End Using
    End Sub

    ''' <summary>
    ''' The counts equal the seed; the cost-centre table is left out because one test drops it.
    ''' </summary>
    Private Shared Sub AssertNothingWritten(ByVal db As TestDatabase)
        Assert.Equal(2, db.Count("T_SYBERA_PERSONEN"))
        Assert.Equal(3, db.Count("T_SYBERA_ZUW_BEREICHE"))
        Assert.Equal(1, db.Count("T_SYBERA_DIENSTSTELLEN"))
        Assert.Equal(1, db.Count("T_SYBERA_ZUW_DIENSTSTELLEN"))
    End Sub

End Class
