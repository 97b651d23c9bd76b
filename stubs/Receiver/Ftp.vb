' Stand-in receiver: its FTP service, the FubarDev.FtpServer package over the receiver's "/".
' Any name and password log in, as the receiver's accounts are not modelled.
Imports System.Net
Imports System.Security.Claims
Imports FubarDev.FtpServer
Imports FubarDev.FtpServer.AccountManagement
Imports FubarDev.FtpServer.FileSystem.DotNet
Imports Microsoft.Extensions.DependencyInjection

Module Ftp

    Private Class AnyUser
        Implements IMembershipProvider

        Public Function ValidateUserAsync(username As String, password As String) As Task(Of MemberValidationResult) Implements IMembershipProvider.ValidateUserAsync
            Dim user As New ClaimsPrincipal(New ClaimsIdentity({New Claim(ClaimTypes.Name, username)}, "receiver"))
            Return Task.FromResult(New MemberValidationResult(MemberValidationStatus.AuthenticatedUser, user))
        End Function
    End Class

    Sub Start()
        Dim services As New ServiceCollection()
        services.Configure(Of DotNetFileSystemOptions)(Sub(o) o.RootPath = Root)
        services.Configure(Of FtpServerOptions)(Sub(o)
                                                    o.ServerAddress = Address
                                                    o.Port = 21
                                                End Sub)
        services.Configure(Of SimplePasvOptions)(Sub(o) o.PublicAddress = IPAddress.Parse(Address))
        services.AddFtpServer(Function(b) b.UseDotNetFileSystem())
        services.AddSingleton(Of IMembershipProvider, AnyUser)()
        services.BuildServiceProvider().GetRequiredService(Of IFtpServerHost)().StartAsync(Threading.CancellationToken.None).Wait()
    End Sub

End Module
