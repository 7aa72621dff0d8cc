' Shared UI and HTTP helpers: a modal message box that Enter can dismiss, and web calls that each
' create their own HttpClient. GetData passes straight to GetWebRequestAsync, which returns the
' body text or Nothing on any failure. MakeWebCall sends a request and discards both the response
' and any error. DownloadFileAsync streams a response to a file and lets exceptions reach the
' caller.
Imports System.Net.Http
Imports System.Net.Security
Imports System.Security.Cryptography.X509Certificates
Imports System.IO
Imports System.Windows.Threading
Imports Wpf.Ui.Controls
Imports System.Windows.Input

Module Generic

    Public Function ShowMessageBox(strMessage As String) As Task
        Dim msgBox = New MessageBox()
        msgBox.Title = "Stingray Updater"
        msgBox.Content = strMessage
        msgBox.CloseButtonAppearance = Wpf.Ui.Controls.ControlAppearance.Primary

        ' Setting DialogResult on Enter lets the dialog be confirmed from the keyboard.
        AddHandler msgBox.KeyDown, Sub(sender, e) If e.Key = Key.Enter Then msgBox.DialogResult = True

        Return msgBox.ShowDialogAsync()
    End Function


    Public Async Function GetWebRequestAsync(url As String) As Task(Of String)
        Try
            Using client As HttpClient = New HttpClient()
                client.Timeout = TimeSpan.FromMinutes(5)
                Dim response As HttpResponseMessage = Await client.GetAsync(url)
                response.EnsureSuccessStatusCode()
                Return Await response.Content.ReadAsStringAsync()
            End Using
        Catch ex As Exception
            ' Timeouts, network errors and non-success statuses all end here, so callers must
            ' check for Nothing.
            Return Nothing
        End Try
    End Function

    Public Async Function GetData(url As String) As Task(Of String)
        Return Await GetWebRequestAsync(url)
    End Function

    ''' <summary>
    ''' As an Async Sub, callers cannot await this or see when it finishes.
    ''' </summary>
    Public Async Sub MakeWebCall(url As String)
        Try
            Using client As HttpClient = New HttpClient()
                client.Timeout = TimeSpan.FromMinutes(5)
                Await client.GetAsync(url)
            End Using
        Catch ex As Exception
        End Try
    End Sub

    Public Async Function DownloadFileAsync(url As String, destination As String) As Task
        Using client = New HttpClient()
            ' ResponseHeadersRead returns once headers arrive, so the body is streamed in
            ' 8192-byte chunks rather than buffered whole.
            Using response = Await client.GetAsync(url, HttpCompletionOption.ResponseHeadersRead)
                response.EnsureSuccessStatusCode()

                Using stream = Await response.Content.ReadAsStreamAsync()
                    Using fs = File.Create(destination)
                        Dim buffer(8191) As Byte
                        Dim n As Integer
                        Do
                            n = Await stream.ReadAsync(buffer, 0, buffer.Length)
                            ' ReadAsync returns 0 only at end of stream; otherwise just the n
                            ' bytes read are written.
                            If n = 0 Then Exit Do
                            Await fs.WriteAsync(buffer, 0, n)
                        Loop
                    End Using
                End Using
            End Using
        End Using
    End Function

End Module
