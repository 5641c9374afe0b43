''' <summary>
''' Holds the version string that AmazonClass logs and republishes.
''' </summary>
Module ChangeControl
    Public Const AppVerCon As String = "1.0.1.14"


End Module
