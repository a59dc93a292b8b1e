Imports System.IO
Imports System.Configuration
Imports System.Security.Cryptography
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Web
Imports System.Xml.Linq
Imports Cylaza.Mediware.CAS.Domain

Namespace Cylaza.Mediware.CAS.Core
    ''' <summary>Functions shared by the pages: API check, log, session, hospital header, amounts in words, template tables.</summary>
    Public Class GenFunction
        Private Shared ReadOnly logLock As New Object

        ''' <summary>HMAC-SHA256 of message under key (UTF-8), as lowercase hex when hexOutput, else Base64.</summary>
        Public Function GetHMACSHA256(ByVal message As String, ByVal key As String, ByVal hexOutput As Boolean) As String
            Dim hash() As Byte
            Using hmac As New HMACSHA256(Encoding.UTF8.GetBytes(key))
                hash = hmac.ComputeHash(Encoding.UTF8.GetBytes(message))
            End Using
            If hexOutput Then
                Return BitConverter.ToString(hash).Replace("-", "").ToLower()
            End If
            Return Convert.ToBase64String(hash)
        End Function

        ''' <summary>Appends a dated line to the log file that web.config names (LogFile).</summary>
        Public Sub AddToLogFile(ByVal message As String, ByVal ex As Exception, ByVal pageName As String, ByVal userCode As String)
            Dim line As String = DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss") & " " & message
            If Not IsNothing(ex) Then
                line = line & " " & ex.ToString()
            End If
            SyncLock logLock
                File.AppendAllText(HttpContext.Current.Server.MapPath(ConfigurationManager.AppSettings("LogFile")), line & Environment.NewLine)
            End SyncLock
        End Sub

        ''' <summary>Ends the request with "Session expired" when the session holds no user.</summary>
        Public Sub CheckSession()
            Dim context As HttpContext = HttpContext.Current
            If context.Session("UserCode") & "" = "" Then
                context.Response.Write("Session expired")
                context.Response.End()
            End If
        End Sub

        ''' <summary>Fills the hospital placeholders of a template from the first hospital.</summary>
        Public Sub HospitalInformation(ByRef html As String, ByVal hoCode As String)
            Dim hospital As HospitalDto = New HospitalBLL().Retrieve(New Criteria())(0)
            html = html.Replace("[HospitalName]", hospital.HospitalName)
            html = html.Replace("[HospitalAddress]", hospital.HospitalAddress)
            html = html.Replace("[HospitalPhone]", hospital.HospitalPhone)
            html = html.Replace("[HospitalGstin]", hospital.HospitalGstin)
        End Sub

        ''' <summary>
        ''' The amount in words, upper case, in Indian grouping. 1300.50 with 2 decimals, "Rupees"
        ''' and "Paise" gives "RUPEES ONE THOUSAND THREE HUNDRED AND FIFTY PAISE ONLY"; a zero
        ''' coin part is left out.
        ''' </summary>
        Public Function NumberToWords(ByVal amount As Decimal, ByVal decimals As Integer, ByVal currency As String, ByVal coin As String) As String
            Dim whole As Decimal = Math.Truncate(Math.Abs(amount))
            Dim part As Decimal = Math.Round((Math.Abs(amount) - whole) * CDec(10 ^ decimals))
            Dim words As String = Trim(currency & " " & IIf(whole = 0, "ZERO", InWords(whole)))
            If part > 0 Then
                words = words & " AND " & Trim(InWords(part) & " " & coin)
            End If
            Return StrConv(words & " ONLY", vbUpperCase)
        End Function

        Private Function InWords(ByVal n As Decimal) As String
            Dim ones() As String = {"", "ONE", "TWO", "THREE", "FOUR", "FIVE", "SIX", "SEVEN", "EIGHT", "NINE", "TEN", "ELEVEN", "TWELVE", "THIRTEEN", "FOURTEEN", "FIFTEEN", "SIXTEEN", "SEVENTEEN", "EIGHTEEN", "NINETEEN"}
            Dim tens() As String = {"", "", "TWENTY", "THIRTY", "FORTY", "FIFTY", "SIXTY", "SEVENTY", "EIGHTY", "NINETY"}
            Dim units() As Decimal = {10000000, 100000, 1000, 100}
            Dim names() As String = {" CRORE ", " LAKH ", " THOUSAND ", " HUNDRED "}
            For i As Integer = 0 To units.Length - 1
                If n >= units(i) Then
                    Return Trim(InWords(Math.Truncate(n / units(i))) & names(i) & InWords(n Mod units(i)))
                End If
            Next
            If n >= 20 Then
                Return Trim(tens(Math.Truncate(n / 10)) & " " & ones(n Mod 10))
            End If
            Return ones(n)
        End Function

        ''' <summary>
        ''' Reads the table definitions that a template holds in comments, one
        ''' &lt;!--&lt;PrintTable Name="[Item List]" TableStyle=".." ...&gt;&lt;Field Id=".." Title=".." /&gt;&lt;/PrintTable&gt;--&gt;
        ''' each. A field is visible unless it says Visible="false".
        ''' </summary>
        Public Function GetPrintTable(ByVal html As String) As PrintTableList
            Dim list As New PrintTableList()
            For Each m As Match In Regex.Matches(html, "<!--\s*(<PrintTable[\s\S]*?</PrintTable>)\s*-->")
                Dim x As XElement = XElement.Parse(m.Groups(1).Value)
                Dim table As New PrintTable With {.Name = x.@Name, .TableStyle = x.@TableStyle, .HeaderRowStyle = x.@HeaderRowStyle, .HeaderDefaultCellStyle = x.@HeaderDefaultCellStyle, .ItemRowStyle = x.@ItemRowStyle, .ItemDefaultCellStyle = x.@ItemDefaultCellStyle}
                For Each f As XElement In x.Elements("Field")
                    table.Fields.Add(New PrintField With {.Id = f.@Id, .Title = f.@Title, .Visible = f.@Visible <> "false", .HeaderStyle = f.@HeaderStyle, .ItemStyle = f.@ItemStyle})
                Next
                list.Add(table)
            Next
            Return list
        End Function
    End Class
End Namespace
