Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.Domain

Partial Class IP_PrintDisbill
    Inherits System.Web.UI.Page

    Protected WithEvents Head1 As Global.System.Web.UI.HtmlControls.HtmlHead
    Protected WithEvents spTitle As Global.System.Web.UI.HtmlControls.HtmlGenericControl
    Protected WithEvents PrintAreaDiv As Global.System.Web.UI.HtmlControls.HtmlGenericControl
    Protected WithEvents form1 As Global.System.Web.UI.HtmlControls.HtmlForm

    Dim _genFun As New GenFunction
    Public Shared decimalcount As Integer

    Public Sub New()
    End Sub

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
Try
        decimalcount = 3
        Dim objHospitalDto As New HospitalDto
        Dim objHospitalBLL As New HospitalBLL
        Dim objCri As New Criteria

        objHospitalDto = objHospitalBLL.Retrieve(objCri)(0)
        decimalcount = Convert.ToInt32(Convert.ToDecimal(objHospitalDto.HospitalDecimal))

        If Not IsPostBack Then


            If Request("API") = "Y" Then

                If _genFun.GetHMACSHA256(Request("slno").ToString() + Request("IpNo").ToString(), "YOUR_API_SESSION_KEY", True) = Request("Session").ToString() Then
                    Dim ds As DataTable = New PortalUserBLL().GetPortalSettings(Request("HoCode"))

                    If Not IsNothing(ds) AndAlso ds.Rows.Count > 0 Then

                        Session("HoCode") = Request("HoCode")
                        Session("UserName") = ds.Rows(0)("USC_NAME") & ""
                        Session("UserCode") = ds.Rows(0)("PSC_DEFPORTALUSCODE") & ""
                    Else
                        _genFun.AddToLogFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod.Name() & ", PrintDisbillAPI: Portal User is not configured in portal settings", Nothing, "", "")
                        Exit Sub
                    End If

                Else
                    Response.Write("Authentication failed")
                    _genFun.AddToLogFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod.Name() & ", PrintDisbillAPI: Authentication failed. Invalid Session ", Nothing, "", "")
                    Exit Sub
                End If

            End If


        End If

        Dim objGenFunction As New GenFunction()
        objGenFunction.CheckSession()

        If Not IsPostBack Then

            If Request("mode") = "S" Then
                PrintDisbill(Request("slno").ToString(), Request("IpNo"), Request("Split"))
            ElseIf Request("mode") = "D" Then
                PrintDetailedDisbill(Request("slno").ToString(), Request("IpNo"), Request("Topup"))
            End If


        End If

        Catch ex As Exception
                Dim objGenFunction As New GenFunction()
                objGenFunction.AddToLogFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod.Name() & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl(), ex, "", "")
        End Try
    End Sub
End Class
