Imports System.Data
Imports System.IO
Imports demo

Module Program
    Sub Main()
        Dim ds As New PassDataSet()
        ds.Passes.AddpassRow("ann", 1234)
        ds.Passes.AddpassRow("bob", 42)

        ' Looks up the row whose "user" key is "bob", so it prints Password 42.
        Dim found = ds.Passes.FindByuser("bob")
        Console.WriteLine("found: " & found.UserName & " " & found.Password)

        Dim xml As New StringWriter()
        ' WriteSchema puts the schema ahead of the rows, so the empty PassDataSet below can read
        ' the XML back into its Passes table.
        ds.WriteXml(xml, XmlWriteMode.WriteSchema)

        Dim back As New PassDataSet()
        back.ReadXml(New StringReader(xml.ToString()))
        For Each row As PassDataSet.passRow In back.Passes
            Console.WriteLine("read back: " & row.UserName & " " & row.Password)
        Next
    End Sub
End Module
