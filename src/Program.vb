Module Program
    ''' <summary>
    ''' The first argument names the system type, "Survey" when none is given.
    ''' </summary>
    Sub Main(ByVal args() As String)
        Application.Run(New FrmLMS(If(args.Length > 0, args(0), "Survey")))
    End Sub
End Module
