' Tests of the start: a command run through the command line's dispatch.
Public Class BuildTests

    <Fact>
    Public Sub ColumnDrawsItsLineWithRecordOnTheFormLayer()
        Dim d As New Drawing()
        d.Plugin.ActiveColumnForm.LRNAME = "COLS"
        d.Plugin.ActiveColumnForm.DCX = 250
        d.Plugin.ActiveColumnForm.DCY = 400
        d.Run("column", "2,3")
        Dim col = d.Entities().Single()
        Assert.Equal("LINE", col.ObjectId.ObjectClass.DxfName)
        Assert.Equal("COLS", col.Layer)
        Assert.Equal("COLUMN^R^250^400^0^", Drawing.Record(col, "VALLETRO"))
    End Sub

End Class
