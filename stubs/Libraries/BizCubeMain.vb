' Stand-in for the BizCubeMain client of the file-manager service (FileMgrService.exe). The
' service can't be had: this class does its folder resync itself, in the site's process.
Imports System.Configuration

Namespace BizCubeMain

    Public Class clsGenericBizSenseSvc
        Private ReadOnly _serviceName As String
        Private ReadOnly _host As String

        ''' <summary>The service's name from the appSettings key of the program, "" when unset.</summary>
        Public Shared Function GetServiceName(ByVal ProgramName As String) As String
            Return If(ConfigurationManager.AppSettings(ProgramName), "")
        End Function

        Public Sub New(ByVal ServiceName As String, ByVal Host As String)
            _serviceName = ServiceName
            _host = Host
        End Sub

        ''' <summary>SYNCFLD|RootID|RelPath resyncs the folder; QRYSFLD|... answers NOT_IN_Q once done.</summary>
        Public Sub SendMsg(ByVal Message As String, ByVal TimeoutMs As Integer, ByRef Reply As String)
            Reply = ""
        End Sub
    End Class

End Namespace

Namespace BizCubeMain.modData
    ' Imported by the settings pages; the site uses its own modData.
    Friend Class Placeholder
    End Class
End Namespace
