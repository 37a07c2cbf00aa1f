''' <summary>
''' Shows a user file's name, status, headers and licencee, read-only, until OK.
''' </summary>
Public Class frmUserFileInfo

    Public Property fileName As String
        Get
            Return txtFileName.Text
        End Get
        Set(value As String)
            txtFileName.Text = value
        End Set
    End Property

    Public Property status As String
        Get
            Return txtStatus.Text
        End Get
        Set(value As String)
            txtStatus.Text = value
        End Set
    End Property

    Public Property infoText As String
        Get
            Return txtInfo.Text
        End Get
        Set(value As String)
            txtInfo.Text = value
        End Set
    End Property
End Class
