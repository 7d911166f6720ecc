Namespace My.Resources

    ''' <summary>
    ''' The resources of Resources.resx reached as My.Resources.X, as well as through the class
    ''' generated from the .resx, My.Resources.Resources.X.
    ''' </summary>
    <HideModuleName()>
    Friend Module MyResources

        ''' <summary>
        ''' Each property here only passes on the property of the same name in the class generated
        ''' from Resources.resx, so a resource renamed or removed in the .resx must be changed here
        ''' too, or this module no longer compiles.
        ''' </summary>
        Friend ReadOnly Property profile_0s As Bitmap
            Get
                ' Inside the My.Resources namespace, Resources resolves to the generated class, so
                ' this reads My.Resources.Resources.profile_0s.
                Return Resources.profile_0s
            End Get
        End Property

        Friend ReadOnly Property profile_1s As Bitmap
            Get
                Return Resources.profile_1s
            End Get
        End Property

        Friend ReadOnly Property profile_2s As Bitmap
            Get
                Return Resources.profile_2s
            End Get
        End Property

        Friend ReadOnly Property profile_3s As Bitmap
            Get
                Return Resources.profile_3s
            End Get
        End Property

        Friend ReadOnly Property profile_4s As Bitmap
            Get
                Return Resources.profile_4s
            End Get
        End Property

        ''' <summary>
        ''' The 32x32 images differ only by resource name, so adding another one needs both a .resx
        ''' entry and a matching property here.
        ''' </summary>
        Friend ReadOnly Property circle_green_32x32 As Bitmap
            Get
                Return Resources.circle_green_32x32
            End Get
        End Property

        Friend ReadOnly Property circle_gray_32x32 As Bitmap
            Get
                Return Resources.circle_gray_32x32
            End Get
        End Property

        Friend ReadOnly Property circle_red_32x32 As Bitmap
            Get
                Return Resources.circle_red_32x32
            End Get
        End Property

        Friend ReadOnly Property circle_blue_32x32 As Bitmap
            Get
                Return Resources.circle_blue_32x32
            End Get
        End Property

        Friend ReadOnly Property loading_spinner_32x32 As Bitmap
            Get
                Return Resources.loading_spinner_32x32
            End Get
        End Property

        Friend ReadOnly Property stop_10_32x32 As Bitmap
            Get
                Return Resources.stop_10_32x32
            End Get
        End Property

        ''' <summary>
        ''' close is an image like the properties above it.
        ''' </summary>
        Friend ReadOnly Property close As Bitmap
            Get
                Return Resources.close
            End Get
        End Property

        ''' <summary>
        ''' The one String resource in this module: the text is returned as the .resx entry holds
        ''' it, with nothing added by this property.
        ''' </summary>
        Friend ReadOnly Property email_profilo_cloud As String
            Get
                Return Resources.email_profilo_cloud
            End Get
        End Property

    End Module

End Namespace
