''' <summary>
''' Checks that GetLastId returns 1 on an empty table and one more than the largest ID afterwards,
''' for example 8 after IDs 4 and 7.
''' </summary>
Public Class UtilsTests

    <Fact>
    Public Sub GetLastIdStartsAtOneAndFollowsTheMaximum()
        Using db As New TestDatabase()
            Assert.Equal(1, GarlaRen.Utils.GetLastId("ID", "T_SYBERA_BEREICHE", db.DataSource))
            db.Execute("INSERT INTO T_SYBERA_BEREICHE (ID,NAME) VALUES (4,'A'); INSERT INTO T_SYBERA_BEREICHE (ID,NAME) VALUES (7,'B')")
            Assert.Equal(8, GarlaRen.Utils.GetLastId("ID", "T_SYBERA_BEREICHE", db.DataSource))
        End Using
    End Sub

End Class
