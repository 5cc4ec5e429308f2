' Builds printable kiosk slips, a payment receipt or a queue token, by loading an HTML template
' from ~/TV/html/, filling its bracketed placeholders and placing the result in PrintAreaDiv. On
' first load, Page_Load picks the slip from the ReqType request value and calls PrintReceipt or
' TokenPrint. Each first runs the template through HospitalInformationIncReport to fill the
' hospital name and address, then fills its own fields with HTML-encoded request values. It then
' queues client script that opens the print dialog and hides the parent window's loading overlay.
' TokenPrintAsync builds the token slip on a separate page instance and returns the markup to its
' caller.
Imports System.Reflection
Imports System.Text
Imports System.Web
Imports System.Web.Services

Public Class TV_TVPrint
    Inherits System.Web.UI.Page
    Implements System.Web.SessionState.IRequiresSessionState

    Protected WithEvents spTitle As System.Web.UI.HtmlControls.HtmlGenericControl
    Protected WithEvents DivRightCloseButton As System.Web.UI.HtmlControls.HtmlGenericControl
    Protected WithEvents DivTitle As System.Web.UI.HtmlControls.HtmlGenericControl
    Protected WithEvents imgbtnclose As System.Web.UI.HtmlControls.HtmlImage
    ''' <summary>
    ''' Created along with the page object rather than only from markup, so the field is never
    ''' Nothing, even on the instance TokenPrintAsync creates, which never loads markup.
    ''' </summary>
    Protected WithEvents PrintAreaDiv As New System.Web.UI.HtmlControls.HtmlGenericControl("div")
    Protected WithEvents frmPrintPreview As System.Web.UI.HtmlControls.HtmlForm

    ''' <summary>
    ''' Each page instance gets its own helper; the shared TokenPrintAsync cannot reach it and
    ''' creates its own.
    ''' </summary>
    Private _genfun As GenFunction = New GenFunction
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        _genfun.CheckCRMSession()
        ' A postback skips both branches, so nothing is placed in the print area.
        If Not IsPostBack Then
            Dim reqtype As String = Request("ReqType")
            ' ReqType is compared case-sensitively; any value other than "KioskReceipt" or "Token"
            ' leaves the print area empty.
            If reqtype = "KioskReceipt" Then
                ' Request(name) searches the query string, form, cookies and server variables; an
                ' absent key yields Nothing.
                PrintReceipt(Request("RefNo"), Request("TransferDate"), Request("CurrencyCode"), Request("TotalFee"), Request("CardType"), Request("Bank"), Request("TxnId"), Request("Doctor"), Request("Session"), Request("Token"), Request("Regfee"), Request("Consfee"), Request("Total"), Request("PatientNo"))
            ElseIf reqtype = "Token" Then
                TokenPrint(Request("TokenNo"), Request("Type"), Request("Name"))
            End If
        End If
    End Sub


    Public Sub PrintReceipt(ByVal RefNo As String, ByVal TransferDate As String, ByVal CurrencyCode As String, ByVal TotalFee As String, ByVal CardType As String, ByVal bank As String, ByVal TxnId As String, ByVal Doctor As String, ByVal Session As String, ByVal Token As String, ByVal RegFee As String, ByVal ConsFee As String, ByVal Total As String, ByVal PatientNo As String)

        Try
            Dim crm As New Cylaza.Mediware.CAS.Domain.CrmBLL
            Dim dt As New DataTable
            Dim templateData As String = ""
            Dim sb As New StringBuilder
            Dim i As Integer = 0
            Dim TranNo As String = ""
            Dim IsPrinted As Boolean


            '------To access the html file from this path---
            Dim templatePath As String = Server.MapPath("~") + "/TV/html/"

            Dim SourceInfo As New System.IO.FileInfo(templatePath + "KioskPaymentReceipt.html")

            ' A missing template file makes OpenText throw, which lands in the catch below and
            ' shows "Print Failed".
            Dim sr As System.IO.StreamReader = SourceInfo.OpenText()
            ' The whole template is decoded before any value is substituted, so the HTML-encoded
            ' values inserted afterwards stay encoded.
            templateData = Server.HtmlDecode(sr.ReadToEnd())
            sr.Close()

            '------Pass all paramaters----- 
            IsPrinted = Me.HospitalInformationIncReport(templateData, "P")
            ' Placeholder names are case-sensitive and every occurrence is replaced. A Nothing
            ' value encodes to Nothing, and Replace then simply removes the placeholder.
            templateData = templateData.Replace("[RefNo]", HttpUtility.HtmlEncode(RefNo))
            templateData = templateData.Replace("[TransferDate]", HttpUtility.HtmlEncode(TransferDate))
            templateData = templateData.Replace("[currencyCode]", HttpUtility.HtmlEncode(CurrencyCode))
            templateData = templateData.Replace("[Amount]", HttpUtility.HtmlEncode(TotalFee))
            templateData = templateData.Replace("[CardType]", HttpUtility.HtmlEncode(CardType))
            templateData = templateData.Replace("[Bank]", HttpUtility.HtmlEncode(bank))
            templateData = templateData.Replace("[PatientNo]", HttpUtility.HtmlEncode(PatientNo))

            ' TxnType is read straight from the request. VB compares Nothing as equal to "", so an
            ' absent TxnType takes the Else branch.
            If Request("TxnType") <> "" Then
                templateData = templateData.Replace("[Doctor]", "0")
                templateData = templateData.Replace("[Session]", "0")
                templateData = templateData.Replace("[token]", "0")
                templateData = templateData.Replace("[RegFee]", "0")
                templateData = templateData.Replace("[ConsFee]", "0")
            Else
                ' The prefix has no space, so a Doctor value of "Lee" prints as "Dr.Lee".
                templateData = templateData.Replace("[Doctor]", "Dr." & HttpUtility.HtmlEncode(Doctor))
                templateData = templateData.Replace("[Session]", HttpUtility.HtmlEncode(Session))
                templateData = templateData.Replace("[token]", HttpUtility.HtmlEncode(Token))
                templateData = templateData.Replace("[RegFee]", HttpUtility.HtmlEncode(RegFee))
                templateData = templateData.Replace("[ConsFee]", HttpUtility.HtmlEncode(ConsFee))
            End If

            templateData = templateData.Replace("[Total]", HttpUtility.HtmlEncode(Total))
            templateData = templateData.Replace("[TransactionID]", HttpUtility.HtmlEncode(TxnId))

            Me.PrintAreaDiv.InnerHtml = templateData

            ' The scripts run in order: the print dialog opens first, then the overlay is hidden,
            ' and the dialog hosting this page closes 2000 ms later.
            _genfun.RunScript(Me, " window.print();  ", True)
            _genfun.RunScript(Me, "window.parent.$('#divPageLoad').css('display','none');setTimeout(function(){ window.parent.$('#CallingPageDiv').dialog('close');},2000); ", True)
        Catch ex As Exception
            ' The log entry holds the method name, taken by reflection, and the raw request URL.
            _genfun.AddToLogFile("Method : " & MethodInfo.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl, ex, "", "")
            ' The caller sees only a generic message; details are in the log.
            _genfun.RunScript(Me, "ShowError('Error','Print Failed ');", True)
        End Try
    End Sub


    Public Sub TokenPrint(ByVal tkn As String, ByVal typ As String, Optional ByVal Name As String = "")

        Try
            Dim crm As New Cylaza.Mediware.CAS.Domain.CrmBLL
            Dim dt As New DataTable
            Dim templateData As String = ""
            Dim sb As New StringBuilder
            Dim i As Integer = 0
            Dim TranNo As String = ""
            Dim IsPrinted As Boolean
            Dim tkngentype As String

            '------To access the html file from this path---
            Dim templatePath As String = Server.MapPath("~") + "/TV/html/"

            Dim SourceInfo As New System.IO.FileInfo(templatePath + "TokenNumberLayout.html")

            Dim sr As System.IO.StreamReader = SourceInfo.OpenText()
            templateData = Server.HtmlDecode(sr.ReadToEnd())
            sr.Close()

            '------Pass all paramaters----- 
            IsPrinted = Me.HospitalInformationIncReport(templateData, "P")
            tkngentype = _genfun.GetConfiguration("QMSTokenGenerateType")
            ' StrConv uppercases the whole string, so the am/pm marker prints as "AM" or "PM".
            templateData = templateData.Replace("[TokenDate]", StrConv(_genfun.GetDateString(Date.Now(), "dd/MM/yyyy hh:mm:ss tt"), vbUpperCase))
            ' With "S" or "SVI" the token prints bare; otherwise the type is prefixed, so typ "nr"
            ' and tkn "12" give "NR12". A missing tkn or typ throws on ToUpper and falls to the
            ' catch.
            If tkngentype = "S" Or tkngentype = "SVI" Then
                templateData = templateData.Replace("[TokenNumber]", HttpUtility.HtmlEncode(tkn.ToUpper()))
            Else
                templateData = templateData.Replace("[TokenNumber]", HttpUtility.HtmlEncode(typ.ToUpper() + tkn.ToUpper()))
            End If

            ' The match is case-sensitive and uses the unconverted typ. Any type other than the
            ' four listed leaves [TokenTypeText] unreplaced in the slip.
            Select Case typ
                Case "RV" : templateData = templateData.Replace("[TokenTypeText]", "Revisit")
                Case "NR"
                    ' Only the "S" mode labels NR as "Token"; "SVI" still shows "New
                    ' Registration".
                    If tkngentype = "S" Then
                        templateData = templateData.Replace("[TokenTypeText]", "Token")
                    Else
                        templateData = templateData.Replace("[TokenTypeText]", "New Registration")
                    End If

                Case "BR" : templateData = templateData.Replace("[TokenTypeText]", "Booked And Revisit")
                Case "PB" : templateData = templateData.Replace("[TokenTypeText]", "Pharmacy Billing")
            End Select

            ' For strings, VB treats Nothing and "" as equal, so both tests reject the same
            ' values; a blank name clears the message line.
            If Name <> Nothing AndAlso Name <> "" Then
                templateData = templateData.Replace("[KioskMessage]", "Kiosk Registered. Patient Name: " + HttpUtility.HtmlEncode(Name))
            Else
                templateData = templateData.Replace("[KioskMessage]", "")
            End If

            Me.PrintAreaDiv.InnerHtml = templateData

            _genfun.RunScript(Me, " window.print();  ", True)
            _genfun.RunScript(Me, "window.parent.$('#divPageLoad').css('display','none');setTimeout(function(){ window.parent.$('#CallingPageDiv').dialog('close');},2000); ", True)
        Catch ex As Exception
            _genfun.AddToLogFile("Method : " & MethodInfo.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl, ex, "", "")
            _genfun.RunScript(Me, "ShowError('Error','Print Failed ');", True)
        End Try


    End Sub

    ''' <summary>
    ''' Reads the first hospital row and writes the name and a composed address into the caller's
    ''' template. Worked example: Address1 "12 Main St", Address2 "Town", Phone "123", other fields
    ''' null gives "12 Main St Town&lt;div class='clear'&gt;&lt;/div&gt;Phone : 123&lt;div
    ''' class='clear'&gt;&lt;/div&gt;".
    ''' </summary>
    Private Function HospitalInformationIncReport(ByRef _FileData As String, ByVal processType As String) As Boolean
        Dim dt, dtHospital As DataTable
        Dim opStr As String = ""
        Dim hospadd As String = ""
        Dim ObjOPConsultDto As New Cylaza.Mediware.CAS.Core.OpConsultDto
        Dim bllOPConsult As New Cylaza.Mediware.CAS.Domain.OpConsultBLL
        Dim objHosp As New Cylaza.Mediware.CAS.Domain.HospitalBLL
        dtHospital = objHosp.RetrieveAsDt()
        Dim bllpatientdetails As New Cylaza.Mediware.CAS.Domain.PatientBLL
        dt = New DataTable


        ' Only row 0 is used; an empty table throws here, which is caught in the calling method's
        ' Try.
        _FileData = _FileData.Replace("[HospitalName]", CType(dtHospital.Rows(0).Item("HospitalName"), String))
        If Not IsDBNull(dtHospital.Rows(0).Item("HospitalAddress1")) Then hospadd = dtHospital.Rows(0).Item("HospitalAddress1")
        If Not IsDBNull(dtHospital.Rows(0).Item("HospitalAddress2")) Then
            ' Later address parts append only when text is already present; otherwise they start
            ' the string without a leading space.
            If hospadd.Trim.Length > 0 Then hospadd &= " " & dtHospital.Rows(0).Item("HospitalAddress2") & "<div class='clear'></div>" Else hospadd = dtHospital.Rows(0).Item("HospitalAddress2")
        End If
        If processType.Length > 0 Then
            If Not IsDBNull(dtHospital.Rows(0).Item("HospitalAddress3")) Then
                If hospadd.Trim.Length > 0 Then hospadd &= " " & dtHospital.Rows(0).Item("HospitalAddress3") & "<div class='clear'></div>" Else hospadd = dtHospital.Rows(0).Item("HospitalAddress3")
            End If
            If Not IsDBNull(dtHospital.Rows(0).Item("HospitalAddress4")) Then
                If hospadd.Trim.Length > 0 Then hospadd &= " " & dtHospital.Rows(0).Item("HospitalAddress4") & "<div class='clear'></div>" Else hospadd = dtHospital.Rows(0).Item("HospitalAddress4")
            End If

        End If
        If Not IsDBNull(dtHospital.Rows(0).Item("HospitalPhone")) Then
            ' When phone is the first part, it starts with a line break and uses the "Phone:"
            ' spelling without a space before the colon.
            If hospadd.Trim.Length > 0 Then hospadd &= "Phone : " & dtHospital.Rows(0).Item("HospitalPhone") & "<div class='clear'></div>" Else hospadd = "<br/>Phone: " & dtHospital.Rows(0).Item("HospitalPhone")
        End If
        If Not IsDBNull(dtHospital.Rows(0).Item("HospitalEmail")) Then
            If hospadd.Trim.Length > 0 Then hospadd &= " Email : " & dtHospital.Rows(0).Item("HospitalEmail") Else hospadd = "Email : " & dtHospital.Rows(0).Item("HospitalEmail")
        End If
        _FileData = _FileData.Replace("[HospitalAddress]", hospadd)

        ' Always returns True; failures surface only as exceptions.
        Return True

    End Function
    'fn to print text
    Public Sub setPrintText(ByVal text As String)

        ' Fills the print area and opens the print dialog. Unlike PrintReceipt and TokenPrint,
        ' this only hides the overlay and does not close the parent dialog.
        Me.PrintAreaDiv.InnerHtml = text
        _genfun.RunScript(Me, " window.print();  ", True)
        _genfun.RunScript(Me, "window.parent.$('#divPageLoad').css('display','none');", True)
    End Sub

    ''' <summary>
    ''' A page method, callable from client script, that returns the token slip's HTML or Nothing on
    ''' failure.
    ''' </summary>
    <WebMethod()>
    Public Shared Function TokenPrintAsync(ByVal tkn As String, ByVal typ As String) As String
        Dim _genfun As GenFunction = New GenFunction
        ' A shared page method has no page instance, so one is created to reach the instance
        ' helpers. It is never rendered: the slip goes back to the caller as the method's result,
        ' or Nothing when the print fails.
        Dim objPrintPage As TV_TVPrint = New TV_TVPrint
        Try
            Dim crm As New Cylaza.Mediware.CAS.Domain.CrmBLL
            Dim dt As New DataTable
            Dim templateData As String = ""
            Dim sb As New StringBuilder
            Dim i As Integer = 0
            Dim TranNo As String = ""
            Dim IsPrinted As Boolean

            '------To access the html file from this path---
            Dim templatePath As String = HttpContext.Current.Server.MapPath("~") + "/TV/html/"

            Dim SourceInfo As New System.IO.FileInfo(templatePath + "TokenNumberLayout.html")

            Dim sr As System.IO.StreamReader = SourceInfo.OpenText()
            templateData = HttpContext.Current.Server.HtmlDecode(sr.ReadToEnd())
            sr.Close()

            '------Pass all paramaters----- 
            IsPrinted = objPrintPage.HospitalInformationIncReport(templateData, "P")

            templateData = templateData.Replace("[TokenDate]", StrConv(_genfun.GetDateString(Date.Now(), "dd/MM/yyyy hh:mm:ss tt"), vbUpperCase))
            ' This format ignores QMSTokenGenerateType and puts " - " between the parts, so "nr"
            ' and "5" give "NR - 5".
            templateData = templateData.Replace("[TokenNumber]", HttpUtility.HtmlEncode(typ.ToUpper() + " - " + tkn.ToUpper()))
            ' Only RV, NR and BR are labelled here; any other type, "PB" included, leaves
            ' [TokenTypeText] in place.
            Select Case typ
                Case "RV" : templateData = templateData.Replace("[TokenTypeText]", "Revisit")
                Case "NR" : templateData = templateData.Replace("[TokenTypeText]", "New Registration")
                Case "BR" : templateData = templateData.Replace("[TokenTypeText]", "Booked And Revisit")
            End Select
            templateData = templateData.Replace("[KioskMessage]", "")

            ' Stores the slip in the page instance's print area, which is read back below as the
            ' return value.
            objPrintPage.setPrintText(templateData)
            _genfun.RunScript(objPrintPage, " window.print();  ", True)
            _genfun.RunScript(objPrintPage, "window.parent.$('#divPageLoad').css('display','none');", True)
            Return objPrintPage.PrintAreaDiv.InnerHtml
        Catch ex As Exception
            _genfun.AddToLogFile("Method : " & MethodInfo.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl, ex, "", "")
            _genfun.RunScript(objPrintPage, "ShowError('Error','Print Failed ');", True)
        End Try

    End Function
End Class
