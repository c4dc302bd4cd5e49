' Extends WebClient so that the FTP passive or active mode set through UsePassive is applied to
' every request it creates.
Imports System.Net

Public Class MyWebClient
    Inherits WebClient

    Private mblnUsePassive As Boolean = True
    Private mblnSendingFile As Boolean = False

    Public Property SendingFile() As Boolean
        Get
            Return mblnSendingFile
        End Get
        Set(ByVal value As Boolean)
            mblnSendingFile = value
        End Set
    End Property

    Private req As FtpWebRequest

    Public Property UsePassive() As Boolean
        Get
            Return mblnUsePassive
        End Get
        Set(ByVal value As Boolean)
            mblnUsePassive = value
        End Set
    End Property

    ''' <summary>
    ''' WebClient calls this for each operation. The address must be an ftp URI so the base request
    ''' converts to FtpWebRequest, and UsePassive must be set before the transfer starts to take
    ''' effect.
    ''' </summary>
    Protected Overrides Function GetWebRequest(ByVal address As System.Uri) As System.Net.WebRequest

        req = MyBase.GetWebRequest(address)
        Debug.Print("Getting web request item using passive setting of " & mblnUsePassive)
        req.UsePassive = mblnUsePassive
        Return req
    End Function
End Class
