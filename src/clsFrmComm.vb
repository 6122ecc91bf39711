''' <summary>
''' Shares one main-form reference; the command-line controller calls every form action through it.
''' </summary>
Public Class clsFrmComm
    Private Shared m_FrmMain As frmMain

    Public Shared Property FrmMain() As frmMain
        Get
            FrmMain = m_FrmMain
        End Get
        Set(ByVal Value As frmMain)
            m_FrmMain = Value
        End Set
    End Property
End Class
