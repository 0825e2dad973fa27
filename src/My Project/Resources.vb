Namespace My.Resources

    ''' <summary>The icons of the script objects: blank placeholder images of the right size.</summary>
    Friend Module Resources

        ''' <summary>
        ''' Each get builds a new Bitmap, so every read gives the caller its own instance to use and
        ''' dispose, and two reads never return the same object.
        ''' </summary>
        Friend ReadOnly Property PLINEcloseByLayer_16x16 As Bitmap
            Get
                ' A Bitmap made from width and height alone has the 32-bit ARGB pixel format.
                Return New Bitmap(16, 16)
            End Get
        End Property

        ''' <summary>
        ''' Nothing is cached, so every read of this 32x32 image allocates another one.
        ''' </summary>
        Friend ReadOnly Property PLINEcloseByLayer_32x32 As Bitmap
            Get
                Return New Bitmap(32, 32)
            End Get
        End Property

        Friend ReadOnly Property BreakLineCrossing_16x16 As Bitmap
            Get
                Return New Bitmap(16, 16)
            End Get
        End Property

        Friend ReadOnly Property BreakLineCrossing_32x32 As Bitmap
            Get
                Return New Bitmap(32, 32)
            End Get
        End Property

        ''' <summary>
        ''' A caller may draw on the returned image without changing what later reads get, since
        ''' each get starts from a fresh Bitmap.
        ''' </summary>
        Friend ReadOnly Property BlockAttCountVal_16x16 As Bitmap
            Get
                Return New Bitmap(16, 16)
            End Get
        End Property

        Friend ReadOnly Property BlockAttCountVal_32x32 As Bitmap
            Get
                Return New Bitmap(32, 32)
            End Get
        End Property

        Friend ReadOnly Property BlockAttMoveValue_16x16 As Bitmap
            Get
                Return New Bitmap(16, 16)
            End Get
        End Property

        Friend ReadOnly Property BlockAttMoveValue_32x32 As Bitmap
            Get
                Return New Bitmap(32, 32)
            End Get
        End Property

        Friend ReadOnly Property BlockInsReplace_16x16 As Bitmap
            Get
                Return New Bitmap(16, 16)
            End Get
        End Property

        Friend ReadOnly Property BlockInsReplace_32x32 As Bitmap
            Get
                Return New Bitmap(32, 32)
            End Get
        End Property

        Friend ReadOnly Property BlockAttValueFilled_16x16 As Bitmap
            Get
                Return New Bitmap(16, 16)
            End Get
        End Property

        ''' <summary>
        ''' As in each pair above, the _16x16 or _32x32 suffix matches the pixel size passed to New
        ''' Bitmap.
        ''' </summary>
        Friend ReadOnly Property BlockAttValueFilled_32x32 As Bitmap
            Get
                Return New Bitmap(32, 32)
            End Get
        End Property

    End Module

End Namespace
