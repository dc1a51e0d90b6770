Option Explicit On

Imports System.Data

Partial Public Class visConcessionImage
    Inherits System.Web.UI.Page
    ''' <summary>
    ''' Serves both as the resource key that InitLang passes to ReadText and as the prefix of the
    ''' error source that LoadText reports.
    ''' </summary>
    Private Const className As String = "visConcessionImage"
    Private mstrCurrentLang As String
    Private mstrCinemaID As String
    Private mstrItemID As String

    ''' <summary>
    ''' Init runs before Load, so the language and query values are set before DisplayImage and
    ''' LoadText use them; InitClassLevelStrings must run before InitLang because InitLang reads
    ''' mstrCurrentLang.
    ''' </summary>
    Private Sub visConcessionImage_Init(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Init

        InitClassLevelStrings()
        InitLang()

    End Sub
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        DisplayImage()

        'Text
        LoadText()
    End Sub

    Private Sub InitClassLevelStrings()

        Try

            If System.Configuration.ConfigurationManager.AppSettings("DualLanguageMode") = "Y" Then

                mstrCurrentLang = Request.QueryString("visLang")
                ' And binds tighter than Or, so the test is empty, Nothing, or neither "1" nor
                ' "2"; for example visLang=3 falls back to "1", so LoadText only ever sees "1" or
                ' "2".
                If mstrCurrentLang = "" Or mstrCurrentLang Is Nothing Or mstrCurrentLang <> "1" And mstrCurrentLang <> "2" Then
                    mstrCurrentLang = "1"
                End If

            Else
                mstrCurrentLang = "1"
            End If

        Catch ex As Exception
            mstrCurrentLang = "1"
        End Try

        ' Both values are Nothing when the key is absent, which VB string comparison treats as
        ' equal to "", so LoadText's empty checks skip the lookup in that case.
        mstrCinemaID = Request.QueryString("visCinemaId")
        mstrItemID = Request.QueryString("visItemCode")

    End Sub
    Private Sub InitLang()

        PageTitle.Text = visUtilities.ReadText("visCommon", mstrCurrentLang, "WebSiteTitle", "")
        lnkClose.Text = visUtilities.ReadText(className, mstrCurrentLang, "lnkClose", "")

    End Sub
    Private Sub DisplayImage()

        Dim strImage As String
        ' The image address is taken directly from the query string; when it is missing or empty,
        ' the image control is hidden instead of rendering an empty source.
        strImage = visUtilities.Nz(Request.QueryString("visImage"), "")
        If strImage = "" Then
            imgItem.Visible = False
        Else
            imgItem.Src = strImage
        End If

    End Sub
    Private Sub LoadText()

        Dim dsData As DataSet
        Dim objDS As Vista.Connect.WebClient.DataServices = Nothing
        Dim strError As String = Nothing

        Try
            objDS = visUtilities.GetDataServices()
            If mstrCinemaID <> "" And mstrItemID <> "" Then
                dsData = objDS.GetConcessionItemDetail(mstrCinemaID, mstrItemID, visConfigSettings.VistaClientID, strError)
                ' Only the first row of the first table is used, and with no rows the labels keep
                ' their markup text.
                If dsData.Tables.Count > 0 Then
                    If dsData.Tables(0).Rows.Count > 0 Then
                        ' Language "2" reads the Alt columns and any other value reads the primary
                        ' columns, so the name fills both the label and the image alt text.
                        If mstrCurrentLang = "2" Then
                            lblConcessionName.Text = visUtilities.Nz(dsData.Tables(0).Rows(0)("Item_strDescriptionAlt"), "")
                            imgItem.Alt = visUtilities.Nz(dsData.Tables(0).Rows(0)("Item_strDescriptionAlt"), "")
                            lblConcessionDescription.Text = visUtilities.Nz(dsData.Tables(0).Rows(0)("Item_strAltExtendedDescription"), "")
                        Else
                            lblConcessionName.Text = visUtilities.Nz(dsData.Tables(0).Rows(0)("Item_strDescription"), "")
                            imgItem.Alt = visUtilities.Nz(dsData.Tables(0).Rows(0)("Item_strDescription"), "")
                            lblConcessionDescription.Text = visUtilities.Nz(dsData.Tables(0).Rows(0)("Item_strExtendedDescription"), "")
                        End If
                    End If
                End If
            End If

        Catch ex As Exception
            ' Errors are reported with code -1 and a "visConcessionImage - LoadText" source, and
            ' the page still renders with whatever text was set before the failure.
            Vista.Connect.WebClient.DataServices.ClientErrorMgr(-1, ex.Message.ToString, className & " - LoadText", visUtilities.GetDBAppId())
        Finally
            ' objDS starts as Nothing so that, if GetDataServices throws, Finally does not dispose
            ' an object that was never created.
            If objDS IsNot Nothing Then
                objDS.Dispose()
            End If
        End Try

    End Sub

End Class
