' Shows a dialog for picking an SSL certificate from the local machine's personal certificate
' store. On Load, LoadCertificates fills the combo box with one entry per certificate, using the
' friendly name and issuer CN as display text and the thumbprint as the value. It then preselects
' the thumbprint stored in the settings or, when no setting exists, the thumbprint of a custom
' certificate file. The caller sets the custom-certificate properties before the form loads and
' reads IsCancel after it closes. The Save button stays enabled only while the selected value is
' non-empty.
Imports System.Security.Cryptography.X509Certificates

Public Class frmSSLSetting
    ''' <summary>
    ''' Starts as True, so closing the window any way other than Save counts as a cancel.
    ''' </summary>
    Private _IsCancel As Boolean = True
    Private _IsCustomCertificate As Boolean
    Private _CustomCertificateFile As String
    Private _CustomCertificatePassw As String

    Public Property IsCancel() As Boolean
        Get
            Return Me._IsCancel
        End Get
        Set(ByVal value As Boolean)
            Me._IsCancel = value
        End Set
    End Property

    ''' <summary>
    ''' Read only when no stored setting exists; it must be set before Load to affect the
    ''' preselection.
    ''' </summary>
    Public Property IsCustomCertificate() As Boolean
        Get
            Return Me._IsCustomCertificate
        End Get
        Set(ByVal value As Boolean)
            Me._IsCustomCertificate = value
        End Set
    End Property

    Public Property CustomCertificateFile() As String
        Get
            Return Me._CustomCertificateFile
        End Get
        Set(ByVal value As String)
            Me._CustomCertificateFile = value
        End Set
    End Property

    Public Property CustomCertificatePassw() As String
        Get
            Return Me._CustomCertificatePassw
        End Get
        Set(ByVal value As String)
            Me._CustomCertificatePassw = value
        End Set
    End Property

    Private Sub frmSSLSetting_Load(sender As Object, e As EventArgs) Handles Me.Load
        LoadCertificates()
        ' The "--Select One--" entry has an empty value, so Save stays disabled while it is
        ' selected.
        btnSave.Enabled = IIf(String.IsNullOrEmpty(cboCertificates.SelectedValue), False, True)
    End Sub

    Private Sub LoadCertificates()
        Dim sCertificate As String = String.Empty
        Dim sPassword As String = String.Empty

        sCertificate = System.IO.Path.Combine(My.Application.Info.DirectoryPath, "server.pfx")
        sPassword = "<certificate-password>"

        Dim objSSL As X509Certificate2 = Nothing

        Try
            If String.IsNullOrEmpty(sPassword) = False Then
                objSSL = New X509Certificate2(sCertificate, sPassword)
            Else
                objSSL = New X509Certificate2(sCertificate)
            End If
        Catch ex As Exception
            objSSL = Nothing
        End Try

        Dim objStore = New X509Store(StoreName.My, StoreLocation.LocalMachine)

        Try
            objStore.Open(OpenFlags.ReadOnly)
            Dim certCollection As X509Certificate2Collection = objStore.Certificates

            Dim friendlyname As String = String.Empty
            Dim thumbprint As String = String.Empty
            Dim certname As String = String.Empty

            Dim lstCerts As New List(Of SSLCertificateList)
            ' Placeholder at index 0; its empty value is what keeps Save disabled until a real
            ' choice is made.
            lstCerts.Add(New SSLCertificateList() With {.Name = "--Select One--", .Value = ""})

            For Each obj As X509Certificate2 In certCollection
                friendlyname = String.Empty
                thumbprint = String.Empty
                certname = String.Empty
                thumbprint = obj.Thumbprint

                If String.IsNullOrEmpty(obj.FriendlyName) = False Then
                    friendlyname = obj.FriendlyName
                End If

                ' The issuer is split on commas and the last part containing "CN=" wins. For
                ' example, "CN=Test CA, O=Org" gives "Test CA". A later part keeps its leading
                ' space, so "O=Org, CN=X" gives " X".
                If String.IsNullOrEmpty(obj.Issuer) = False Then
                    Dim iss() As String = obj.Issuer.Split(",")
                    For Each I In iss
                        If (I.Contains("CN=")) Then
                            certname = I.Replace("CN=", "")
                        End If
                    Next
                End If

                ' With friendly name "Web" and issuer CN "Test CA" the entry reads "Web (Test
                ' CA)". With no friendly name it reads just "Test CA".
                If (String.IsNullOrEmpty(certname) = False) Then
                    If (String.IsNullOrEmpty(friendlyname)) Then
                        friendlyname = certname
                    Else
                        friendlyname = String.Concat(friendlyname, " (", certname, ")")
                    End If
                End If

                lstCerts.Add(New SSLCertificateList() With {.Name = friendlyname, .Value = thumbprint})
            Next

            ' Adds a fixed entry whose value is a single space unless one with that name is
            ' already listed. The space passes the IsNullOrEmpty checks, so choosing it enables
            ' Save, unlike the placeholder.
            If lstCerts.Where(Function(c) c.Name.Trim = "PrivoRio").Count = 0 Then
                lstCerts.Add(New SSLCertificateList() With {.Name = "PrivoRio", .Value = " "})
            End If

            cboCertificates.DataSource = lstCerts
            cboCertificates.DisplayMember = "Name"
            cboCertificates.ValueMember = "Value"

            ' A stored setting takes priority. If it exists but its value is empty, nothing is
            ' selected here and the fallback below applies.
            Dim objSetting As OM.OMLSDB.DTO.Settings = gLS.GetSettings(COMPANY_ID, "ST")

            If objSetting IsNot Nothing Then
                If (String.IsNullOrEmpty(objSetting.Value) = False) Then
                    cboCertificates.SelectedValue = objSetting.Value
                End If
            Else
                cboCertificates.SelectedValue = " "
                ' The custom file is only used when it exists and passes
                ' CertificateHelper.CheckCertificate. Its thumbprint is then selected, provided it
                ' matches a listed entry.
                If Me.IsCustomCertificate Then
                    Dim sCertFile As String = Me.CustomCertificateFile
                    Dim sPwd As String = Me.CustomCertificatePassw
                    If System.IO.File.Exists(sCertFile) Then
                        If CertificateHelper.CheckCertificate(sCertFile, sPwd) Then
                            thumbPrint = CertificateHelper.GetCertThumbPrint(sCertFile, sPwd)
                            If String.IsNullOrEmpty(thumbPrint) = False Then
                                cboCertificates.SelectedValue = thumbPrint
                            End If
                        End If
                    End If
                End If
            End If


            cboCertificates.Enabled = True
            ' If the placeholder or nothing is still selected and other entries exist, this falls
            ' back to the single-space entry.
            If (cboCertificates.SelectedIndex <= 0 AndAlso cboCertificates.Items.Count > 1) Then
                cboCertificates.SelectedValue = " "
            End If


        Catch ex As Exception
            MsgBox(ex.Message)
        Finally
            objStore.Close()
            If objSSL IsNot Nothing Then objSSL.Reset()
        End Try
    End Sub

    Private Sub btnSave_Click(sender As Object, e As EventArgs) Handles btnSave.Click
        IsCancel = False
        Me.Close()
    End Sub

    Private Sub btnCancel_Click(sender As Object, e As EventArgs) Handles btnCancel.Click
        IsCancel = True
        Me.Close()
    End Sub

    Private Sub cboCertificates_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cboCertificates.SelectedIndexChanged
        Try
            ' Same rule as on Load. If the selected value cannot be read as a string, the Catch
            ' disables Save.
            If (String.IsNullOrEmpty(cboCertificates.SelectedValue)) Then
                btnSave.Enabled = False
            Else
                btnSave.Enabled = True
            End If
        Catch ex As Exception
            btnSave.Enabled = False
        End Try
    End Sub
End Class

Public Class SSLCertificateList
    Property Name As String
    Property Value As String
End Class
