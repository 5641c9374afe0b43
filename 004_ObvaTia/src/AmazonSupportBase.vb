''' <summary>
''' Holds the program name as a public string constant, available across the whole project.
''' </summary>
Module AmazonSupportBase

    Public Const Program As String = "ObvaTia"

End Module
