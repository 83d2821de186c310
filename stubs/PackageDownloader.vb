' Stand-in for NuGet.PackageManagement's PackageDownloader, which the package registry here does
' not serve: only the member the installer calls. It hands on to NuGet.Protocol's DownloadResource
' of the given repository.
Imports System.Threading
Imports NuGet.Common
Imports NuGet.Packaging.Core
Imports NuGet.Protocol.Core.Types

Namespace Global.NuGet.PackageManagement

    Public NotInheritable Class PackageDownloader

        ''' <summary>
        ''' Fetches the package from the repository; a package the repository does not have throws.
        ''' </summary>
        Public Shared Async Function GetDownloadResourceResultAsync(sourceRepository As SourceRepository, packageIdentity As PackageIdentity, downloadContext As PackageDownloadContext, globalPackagesFolder As String, logger As ILogger, token As CancellationToken) As Task(Of DownloadResourceResult)
            Dim resource As DownloadResource = Await sourceRepository.GetResourceAsync(Of DownloadResource)(token)
            Dim result As DownloadResourceResult = Await resource.GetDownloadResourceResultAsync(packageIdentity, downloadContext, globalPackagesFolder, logger, token)
            If result.Status <> DownloadResourceResultStatus.Available Then
                result.Dispose()
                Throw New InvalidOperationException("Package " & packageIdentity.ToString() & " not found on repository " & sourceRepository.PackageSource.Source)
            End If
            Return result
        End Function

    End Class

End Namespace
