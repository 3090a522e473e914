' Pairs a tenant's key and name; the constructor takes the name first.
Imports System.Data.OleDb

Public Class LinkedTenant
    Public TenantPK As String
    Public Name As String
    Public Sub New(ByVal _name As String, ByVal _pk As String)
        TenantPK = _pk
        Name = _name
    End Sub
End Class
