Namespace My.Resources

    ''' <summary>
    ''' The program's resources, embedded from the Resources folder.
    ''' </summary>
    Friend Module Resources

        Friend ReadOnly Property headset1() As System.Drawing.Icon
            Get
                Return New System.Drawing.Icon(GetType(Resources).Assembly.GetManifestResourceStream("headset1.ico"))
            End Get
        End Property
    End Module
End Namespace
