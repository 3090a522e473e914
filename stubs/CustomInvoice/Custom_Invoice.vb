' STAND-IN for a customer's own customised invoice module. It writes the invoice text it is
' handed to the file that the CUSTOM_INVOICE_FILE environment variable names.
Public Class Custom_Invoice
    Public Shared Sub RunCustomizedModule(ByVal sWholeInvoice As String)
        System.IO.File.WriteAllText(Environment.GetEnvironmentVariable("CUSTOM_INVOICE_FILE"), sWholeInvoice)
    End Sub
End Class
