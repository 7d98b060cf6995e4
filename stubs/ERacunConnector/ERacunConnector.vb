' STAND-IN: not the real ERacunConnector client library. It replaces the client of the three
' e-invoice exchange services (FINA, ePoslovanje, moj-eRačun), which no package registry serves and
' which can't be reached from here. It sends nothing over the network: it checks, as the services
' would, that the credentials are there and that the payload is a UBL Invoice whose cbc:ID is the
' invoice number, then accepts with a new ElectronicId or refuses by throwing. GetApiKeyAsync is a
' sign-in stand-in that derives a key from the provider and the login.
Imports System.IO
Imports System.Security.Cryptography
Imports System.Text
Imports System.Xml.Linq
Imports ERacunConnector.Models
Imports Newtonsoft.Json

Namespace ERacunConnector

    Public Class ERacunConnector
        ''' <summary>The UnifiedStatusCode of an accepted invoice: "received".</summary>
        Public Const UnifiedStatusReceived As Integer = 1

        Public Shared Function Create(provider As ProviderType, options As ProviderOptions) As ERacunClient
            Return New ERacunClient(provider, options)
        End Function
    End Class

    Public Class ERacunClient
        Private ReadOnly _provider As ProviderType
        Private ReadOnly _options As ProviderOptions

        Friend Sub New(provider As ProviderType, options As ProviderOptions)
            _provider = provider
            _options = options
        End Sub

        Public Function SendInvoiceAsync(payload As InvoicePayload) As Task(Of SendInvoiceResult)
            Dim problems As New List(Of String)
            Select Case _provider
                Case ProviderType.Fina
                    If String.IsNullOrEmpty(_options.CertificatePath) OrElse Not File.Exists(_options.CertificatePath) Then
                        problems.Add("Certificate file not found.")
                    End If
                Case ProviderType.ePoslovanje
                    If String.IsNullOrEmpty(_options.ApiKey) Then problems.Add("API key is missing.")
                    If String.IsNullOrEmpty(Setting("SoftwareId")) Then problems.Add("SoftwareId is missing.")
                Case ProviderType.MojERacun
                    If String.IsNullOrEmpty(_options.Username) Then problems.Add("Username is missing.")
                    If String.IsNullOrEmpty(_options.Password) Then problems.Add("Password is missing.")
                    If String.IsNullOrEmpty(Setting("CompanyId")) Then problems.Add("CompanyId is missing.")
            End Select
            problems.AddRange(CheckInvoice(payload))
            If problems.Count > 0 Then Refuse("Sending the invoice failed.", problems)
            Return Task.FromResult(New SendInvoiceResult With {
                .ElectronicId = Guid.NewGuid().ToString("N"),
                .UnifiedStatusCode = ERacunConnector.UnifiedStatusReceived
            })
        End Function

        Public Function GetApiKeyAsync() As Task(Of String)
            Dim problems As New List(Of String)
            If String.IsNullOrEmpty(_options.Username) Then problems.Add("Username is missing.")
            If String.IsNullOrEmpty(_options.Password) Then problems.Add("Password is missing.")
            If problems.Count > 0 Then Refuse("Sign-in failed.", problems)
            Dim login As Byte() = Encoding.UTF8.GetBytes(_provider.ToString() & vbLf & _options.Username & vbLf & _options.Password)
            Return Task.FromResult(Convert.ToHexString(SHA256.HashData(login)).ToLowerInvariant())
        End Function

        Private Function Setting(name As String) As String
            Dim value As String = Nothing
            If _options.AdditionalSettings IsNot Nothing Then _options.AdditionalSettings.TryGetValue(name, value)
            Return value
        End Function

        ''' <summary>
        ''' The payload must be a UBL Invoice (root Invoice in the Invoice-2 namespace) whose cbc:ID
        ''' is the invoice number.
        ''' </summary>
        Private Shared Function CheckInvoice(payload As InvoicePayload) As List(Of String)
            Dim problems As New List(Of String)
            Dim doc As XDocument
            Try
                doc = XDocument.Parse(payload.PayloadXml)
            Catch ex As Exception
                problems.Add("The payload is not well-formed XML.")
                Return problems
            End Try
            Dim inv As XNamespace = "urn:oasis:names:specification:ubl:schema:xsd:Invoice-2"
            Dim cbc As XNamespace = "urn:oasis:names:specification:ubl:schema:xsd:CommonBasicComponents-2"
            If doc.Root.Name <> inv + "Invoice" Then
                problems.Add("The payload is not a UBL Invoice.")
            ElseIf doc.Root.Element(cbc + "ID")?.Value <> payload.InvoiceNumber Then
                problems.Add("cbc:ID does not match the invoice number " & payload.InvoiceNumber & ".")
            End If
            Return problems
        End Function

        ''' <summary>
        ''' Throws the service's refusal. ePoslovanje answers with JSON: "error" and "details", one
        ''' detail per problem, separated by "; ", each ending in " Trace " and the request id.
        ''' </summary>
        Private Sub Refuse(what As String, problems As List(Of String))
            If _provider = ProviderType.ePoslovanje Then
                Dim trace As String = Guid.NewGuid().ToString()
                Dim details As String = String.Join("; ", problems.Select(Function(p) p & " Trace " & trace))
                Dim json As String = JsonConvert.SerializeObject(New Dictionary(Of String, String) From {
                    {"error", "Request refused"}, {"details", details}})
                Throw New InvalidOperationException("ePoslovanje: " & what & " Response: " & json)
            End If
            Throw New InvalidOperationException(_provider.ToString() & ": " & what & " " & String.Join(" ", problems))
        End Sub
    End Class

End Namespace

Namespace ERacunConnector.Models

    Public Enum ProviderType
        Fina
        ePoslovanje
        MojERacun
    End Enum

    Public Class ProviderOptions
        Public Property BaseUrl As String
        Public Property CertificatePath As String
        Public Property CertificatePassword As String
        Public Property ApiKey As String
        Public Property Username As String
        Public Property Password As String
        Public Property AdditionalSettings As Dictionary(Of String, String)
    End Class

    Public Class InvoicePayload
        Public Property InvoiceNumber As String
        Public Property PayloadXml As String
    End Class

    Public Class SendInvoiceResult
        Public Property ElectronicId As String
        Public Property UnifiedStatusCode As Integer?
    End Class

End Namespace
