Imports System.Web
Imports System.Web.UI
Imports Vista.Connect.WebClient
Imports System.Text
Imports System.Configuration

''' <summary>
''' Page that takes a 3-D Secure return post and sends its fields on to
''' visWebPayment3DSecurePay.aspx. It does this with startup script that fills the form
''' frmWebPayment3DSecureWait and submits it.
''' </summary>
Public Class visWebPayment3DSecureWait
  Inherits System.Web.UI.Page

  Private Const className As String = "visWebPaymentWait"

#Region " Page Level Objects "

  ''' <summary>
  ''' Set by GetOrder and read by GetReturnFieldNames. It stays Nothing when the session ID is blank
  ''' or the lookup throws, and GetReturnFieldNames then returns an empty field list.
  ''' </summary>
  Private mobjOrder As Vista.Connect.WebClient.Order

#End Region

  Protected Sub New()
  End Sub

#Region " Page Event Handlers "

  Protected Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

    ' All of the page's work runs on load; nothing here depends on postback state.
    Me.PostTo3DSecurePaymentPage()

  End Sub

#End Region

#Region " Private Methods "

	''' <summary>
	''' Builds script with two functions. redirect() copies request values into form fields, sets
	''' the action and submits. showAnim() swaps the processing image. redirect() is first called
	''' 300 ms after load, and it schedules showAnim() 200 ms later.
	''' </summary>
	Private Sub PostTo3DSecurePaymentPage()

    Dim objScript As New System.Text.StringBuilder
    Dim ctlNewField As HtmlControls.HtmlInputHidden
    Dim arrFields() As String
    Dim strDelimFields As String
    Dim strValueTemp As String
    Dim strWebClass As String = ""

    objScript.Append("<script language='javascript'>")
    objScript.Append("  function redirect()")
    objScript.Append("  {")

    ' Through ByRef, strWebClass gets the bank service name, and the return value is a
    ' semicolon-delimited list of field names. On any failure both stay empty, so Case Else runs
    ' on an empty list and only the action and submit lines are written.
    strDelimFields = GetReturnFieldNames(strWebClass)

    ' UCase makes the service match case-insensitive. The named services post fixed field pairs
    ' and ignore the configured list.
    Select Case UCase(strWebClass)
      Case "VISYESPAYWEB", "VISCOMMIDEAWEB"
        objScript.Append("  document.frmWebPayment3DSecureWait.MD.value='" & visUtilities.JScriptSafeString(visUtilities.Nz(Request.Item("MD"), "")) & "';")
        objScript.Append("  document.frmWebPayment3DSecureWait.PaRes.value='" & visUtilities.JScriptSafeString(visUtilities.Nz(Request.Item("PaRes"), "")) & "';")
      Case "VISCITIBANKWEB"
        objScript.Append("  document.frmWebPayment3DSecureWait.MD.value='" & visUtilities.JScriptSafeString(visUtilities.Nz(Request.Item("MD"), "")) & "';")
        objScript.Append("  document.frmWebPayment3DSecureWait.DR.value='" & visUtilities.JScriptSafeString(visUtilities.Nz(Request.Item("DR"), "")) & "';")
      Case Else
        ' For example, "MD;PaRes;;Foo" splits into four entries. The empty third entry is skipped,
        ' so three assignments are written.
        arrFields = strDelimFields.Split(";"c)
        For i As Integer = 0 To arrFields.Length - 1
          strValueTemp = ""
          If arrFields(i) <> "" Then
            ' A field the form lacks is added as a hidden input in the placeholder, so the script
            ' has a control to fill. An existing control is filled as it is.
            If frmWebPayment3DSecureWait.FindControl(arrFields(i)) Is Nothing Then
              ctlNewField = New HtmlControls.HtmlInputHidden
              ctlNewField.ID = arrFields(i)
              Me.plhRequestFields.Controls.Add(ctlNewField)
              ' Nz turns a missing request value into "", and JScriptSafeString is applied before
              ' the value goes inside a single-quoted script literal.
              strValueTemp = visUtilities.JScriptSafeString(visUtilities.Nz(Request.Item(arrFields(i)), ""))
              objScript.Append("  document.frmWebPayment3DSecureWait." & arrFields(i) & ".value = '" & strValueTemp & "';")
            Else
              objScript.Append("  document.frmWebPayment3DSecureWait." & arrFields(i) & ".value='" & visUtilities.JScriptSafeString(visUtilities.Nz(Request.Item(arrFields(i)), "")) & "';")
            End If
          End If
        Next
    End Select

    ' Every bank service posts to the same target page.
    objScript.Append("  document.frmWebPayment3DSecureWait.action='visWebPayment3DSecurePay.aspx';")

    objScript.Append("  setTimeout('showAnim()',200);")

    objScript.Append("  document.frmWebPayment3DSecureWait.submit();")
    objScript.Append("  }")
    objScript.Append(vbTab & "function showAnim()")
    objScript.Append("  {")
    objScript.Append("  document.frmWebPayment3DSecureWait.imgProcessing.src='Processing.gif#';")
    objScript.Append("  }")
    ' The try/catch covers only the scheduling call. Errors raised later inside redirect() run
    ' outside it.
    objScript.Append("  try {")
    objScript.Append("  setTimeout('redirect()',300);")
    objScript.Append("  }")
    objScript.Append("  catch(e) {")
    objScript.Append("  }")
    objScript.Append("</script>")

    ' Registering uses the page type and the key "Post". ASP.NET emits only one script for that
    ' pair per request.
    ClientScript.RegisterStartupScript(Me.GetType(), "Post", objScript.ToString)


	End Sub

	''' <summary>
	''' Steps: resolve the session ID, load the order, and read the card type from the first row of
	''' its web payment data. Then find the bank service for that card type and the order's cinema,
	''' and return that service's configured 3-D Secure return fields.
	''' </summary>
	Private Function GetReturnFieldNames(ByRef BankService As String) As String

    Dim objData As DataServices = visUtilities.GetDataServices
    Dim objDS As DataSet
    Dim objDR As DataRow
    Dim dsBankServices As DataSet
    Dim strCardType As String = ""
    Dim strSessionID As String = ""
    Dim strReturnFields As String = ""
    Dim strMessage As String = ""

    Try
      ' MD may carry a suffix after "_": "ABC_123" becomes "ABC". Because the test is IndexOf > 0,
      ' an MD that starts with "_" is kept whole.
      strSessionID = visUtilities.Nz(Request.Item("MD"), "")

      If Not strSessionID = "" Then
        If strSessionID.IndexOf("_") > 0 Then
          strSessionID = strSessionID.Substring(0, strSessionID.IndexOf("_"))
        End If
      Else
        ' With no MD, the cookie is used, and this may also give "".
        strSessionID = Me.GetUserIDFromCookie()
      End If


      GetOrder(strSessionID)

      If Not mobjOrder Is Nothing Then

        objDS = mobjOrder.GetWebPaymentData(strSessionID, strMessage)

        If objDS Is Nothing Then
          DataServices.ClientErrorMgr(-1, "No order data found for this user.", "visWebPaymentWait - GetReturnFieldNames", visUtilities.GetDBAppId)
          Return ""
        Else
          ' A table with no rows leaves strCardType as "", and the bank-service lookup still runs
          ' with that empty card type.
          If objDS.Tables.Count > 0 Then
            If objDS.Tables(0).Rows.Count > 0 Then
              strCardType = visUtilities.Nz(objDS.Tables(0).Rows(0).Item("OrderWP_strCardType"), "")
            End If
          Else
            Return ""
          End If
        End If

        dsBankServices = objData.GetPayTypeBankService(strCardType, mobjOrder.CinemaID, strMessage)

        If dsBankServices Is Nothing Then
          DataServices.ClientErrorMgr(-1, "No bank service found for this card type.", "visWebPaymentWait - GetReturnFieldNames", visUtilities.GetDBAppId)
          Return ""
        Else
          If dsBankServices.Tables.Count > 0 Then
            If dsBankServices.Tables(0).Rows.Count > 0 Then
              objDR = dsBankServices.Tables(0).Rows(0)
              If visUtilities.Nz(objDR("WebPay_strBankService"), "") <> "" Or Not objDR("WebPay_strBankService") Is Nothing Then
                BankService = visUtilities.Nz(objDR("WebPay_strBankService"), "")
                strReturnFields = visUtilities.Nz(objDR("WebPay_strVista3DSReturnFields"), "")
              End If
            End If
          End If
        End If

      End If
      ' Gives "" when no order was loaded or no bank-service row was found.
      Return strReturnFields

    Catch ex As Exception
      DataServices.ClientErrorMgr(-1, ex.Message.ToString, "visWebPaymentWait - GetReturnFieldNames", visUtilities.GetDBAppId)
      Return ""
    Finally
      ' Finally runs after each Return, so objData is disposed on every exit path.
      If Not objData Is Nothing Then
        objData.Dispose()
      End If
    End Try

  End Function

	''' <summary>
	''' Gives True only when a non-blank session ID loads an order with message "OK" and nothing
	''' throws. Finally sets the result from blnError, so Exit Function paths give False.
	''' </summary>
	Private Function GetOrder(ByVal SessionID As String) As Boolean

    Dim blnError As Boolean
    Dim strMessage As String

    Try
      'Perhaps the session has expired?
      'Cannot get the customer ID, so cannot get back updated order status.
      If Trim(SessionID) = "" Then
        DataServices.ClientErrorMgr(-1, "Customer ID cannot be resolved, therefore could not make an order for this customer as could not uniquely identify them. This should not happen, potentially someone trying to hack the site, so catch here.", "visWebPaymentWait - GetOrder", visUtilities.GetDBAppId)
        blnError = True
        Exit Function
      End If

      mobjOrder = visUtilities.GetOrder(SessionID, strMessage)

      ' mobjOrder is assigned before this check and is not cleared. An order that comes back with
      ' a non-"OK" message is still used by GetReturnFieldNames.
      If mobjOrder Is Nothing Or strMessage <> "OK" Then
        DataServices.ClientErrorMgr(-1, "Could not get order. Maybe a problem connecting to or querying the VISTAIT database.", "visWebPaymentWait - GetOrder", visUtilities.GetDBAppId)
        blnError = True
        Exit Function
      End If

    Catch ex As Exception
      DataServices.ClientErrorMgr(-1, ex.Message.ToString, "visWebPaymentWait - GetOrder", visUtilities.GetDBAppId)
      blnError = True
    Finally
      If blnError Then
        GetOrder = False
      Else
        GetOrder = True
      End If
    End Try

  End Function

  ''' <summary>
  ''' Returns the visSessionID cookie value unless UseCookies is exactly "N". A missing setting or a
  ''' read error counts as using cookies; "n" or any other value does too.
  ''' </summary>
  Private Function GetUserIDFromCookie() As String

    Dim strUseCookies As String

    Try

      strUseCookies = ConfigurationManager.AppSettings.Item("UseCookies")

    Catch
      strUseCookies = "Y"
    End Try

    If strUseCookies <> "N" Then
      If Not Me.Request.Cookies.Item("visSessionID") Is Nothing Then
        Dim MyCookie As HttpCookie
        MyCookie = Request.Cookies("visSessionID")
        Return MyCookie.Value
      End If
      Return ""
    Else
      Return ""
    End If

  End Function

#End Region

End Class
