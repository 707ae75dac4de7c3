''' <summary>
''' Windows form whose second button reads an XML file from the current working directory into a
''' DataSet and then disposes it without using the data; the other handlers are empty.
''' </summary>
Public Class Form1

    Private Sub Form1_Load(sender As System.Object, e As System.EventArgs) Handles MyBase.Load

    End Sub

    Private Sub Button1_Click(sender As System.Object, e As System.EventArgs) Handles Button1.Click

    End Sub

    Private Sub Button2_Click(sender As System.Object, e As System.EventArgs) Handles Button2.Click
        Dim ds As New System.Data.DataSet
        ds.ReadXml("DEVELOPER13test.xml")
        ds.Dispose()
        ds = Nothing
    End Sub
End Class
