''' <summary>
''' Test-only page, served beside the pages under test: it puts into the session the values that
''' the larger program's other pages would set. Each query-string pair becomes Session(key): "True"
''' and "False" as Booleans, whole numbers as Integers, keys ending in "Date" as dates, and each
''' Holiday=key|date|description as one Utilities.HolidayInfo of ArrayHolidays, and the
''' TempTableList values as its array of names.
''' </summary>
Public Class Seed
    Inherits System.Web.UI.Page

    Protected Overrides Sub OnLoad(ByVal e As EventArgs)
        Dim aryHolidays As New List(Of WebLink.Utilities.HolidayInfo)
        For Each sKey As String In Request.QueryString.AllKeys
            Dim sValue As String = Request.QueryString(sKey)
            Dim iValue As Integer
            If sKey = "Holiday" Then
                For Each sHoliday As String In Request.QueryString.GetValues(sKey)
                    Dim sParts() As String = sHoliday.Split("|"c)
                    Dim thisHoliday As WebLink.Utilities.HolidayInfo
                    thisHoliday.fPK = sParts(0)
                    thisHoliday.dDate = Date.Parse(sParts(1), Globalization.CultureInfo.InvariantCulture)
                    thisHoliday.sDescription = sParts(2)
                    aryHolidays.Add(thisHoliday)
                Next
                Session("ArrayHolidays") = aryHolidays.ToArray
            ElseIf sKey = "TempTableList" Then
                Session(sKey) = Request.QueryString.GetValues(sKey)
            ElseIf sValue = "True" Or sValue = "False" Then
                Session(sKey) = Boolean.Parse(sValue)
            ElseIf Integer.TryParse(sValue, iValue) Then
                Session(sKey) = iValue
            ElseIf sKey.EndsWith("Date") Then
                Session(sKey) = Date.Parse(sValue, Globalization.CultureInfo.InvariantCulture)
            Else
                Session(sKey) = sValue
            End If
        Next
        Response.Write("seeded")
    End Sub
End Class
