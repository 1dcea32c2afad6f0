''' <summary>
''' Shows Form1, or with a first argument of /Remove only calls its Remove.
''' </summary>
Module Program
    Sub Main(args As String())
        If args.Length > 0 AndAlso args(0) = "/Remove" Then
            Call New Form1().Remove()
        Else
            Application.Run(New Form1)
        End If
    End Sub
End Module
