Namespace My.Resources

    ''' <summary>
    ''' The project's own images, embedded from Resources\. Both are blank placeholders.
    ''' </summary>
    Friend Module Resources

        Private Function GetBitmap(name As String) As Bitmap
            Return New Bitmap(GetType(Resources).Assembly.GetManifestResourceStream(name))
        End Function

        Friend ReadOnly Property small_64 As Bitmap
            Get
                Return GetBitmap("small_64.png")
            End Get
        End Property

        Friend ReadOnly Property Error_Circle As Bitmap
            Get
                Return GetBitmap("Error_Circle.png")
            End Get
        End Property
    End Module

End Namespace
