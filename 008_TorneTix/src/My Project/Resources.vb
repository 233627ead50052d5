''' <summary>
''' The plug-in's images. They are blank placeholders of the toolbar size: the pictures themselves
''' do not ship with this source.
''' </summary>
Namespace My.Resources

    ''' <summary>
    ''' Members are Friend and sit in a module inside the My.Resources namespace, so code anywhere
    ''' in this project reaches them as My.Resources.NAME without creating anything first.
    ''' </summary>
    Friend Module Resources

        ''' <summary>A new image on each call, as a resource manager gives: a form may dispose it.</summary>
        Private Function Blank(ByVal ImgNam As String) As System.Drawing.Bitmap
            ' The size is fixed at 16 by 16 pixels whatever name is passed, so every property in
            ' this module yields an image of that size. Each call allocates a new GDI+ bitmap,
            ' which holds unmanaged memory until it is disposed or collected.
            Return New System.Drawing.Bitmap(16, 16)
        End Function

        ''' <summary>
        ''' Each read-only property below follows this one pattern: its getter passes its own name
        ''' to Blank and returns the result. Two reads of the same property therefore give two
        ''' separate Bitmap objects, and disposing one leaves the other usable.
        ''' </summary>
        Friend ReadOnly Property ADD_DK As System.Drawing.Bitmap
            Get
                Return Blank("ADD_DK")
            End Get
        End Property
        Friend ReadOnly Property ALICEN_DK As System.Drawing.Bitmap
            Get
                Return Blank("ALICEN_DK")
            End Get
        End Property
        Friend ReadOnly Property ALILFT_DK As System.Drawing.Bitmap
            Get
                Return Blank("ALILFT_DK")
            End Get
        End Property
        Friend ReadOnly Property ALIRGT_DK As System.Drawing.Bitmap
            Get
                Return Blank("ALIRGT_DK")
            End Get
        End Property
        Friend ReadOnly Property APPLY_DK As System.Drawing.Bitmap
            Get
                Return Blank("APPLY_DK")
            End Get
        End Property
        Friend ReadOnly Property ARROWLT_DK As System.Drawing.Bitmap
            Get
                Return Blank("ARROWLT_DK")
            End Get
        End Property
        Friend ReadOnly Property AUDIOF_DK As System.Drawing.Bitmap
            Get
                Return Blank("AUDIOF_DK")
            End Get
        End Property
        Friend ReadOnly Property BROWSER_DK As System.Drawing.Bitmap
            Get
                Return Blank("BROWSER_DK")
            End Get
        End Property
        Friend ReadOnly Property BULLETS_DK As System.Drawing.Bitmap
            Get
                Return Blank("BULLETS_DK")
            End Get
        End Property
        Friend ReadOnly Property CAD_DK As System.Drawing.Bitmap
            Get
                Return Blank("CAD_DK")
            End Get
        End Property
        ''' <summary>
        ''' The five CHECK properties differ only in the digit of the name they pass; the images
        ''' they return are alike in size.
        ''' </summary>
        Friend ReadOnly Property CHECK0_DK As System.Drawing.Bitmap
            Get
                Return Blank("CHECK0_DK")
            End Get
        End Property
        Friend ReadOnly Property CHECK1_DK As System.Drawing.Bitmap
            Get
                Return Blank("CHECK1_DK")
            End Get
        End Property
        Friend ReadOnly Property CHECK2_DK As System.Drawing.Bitmap
            Get
                Return Blank("CHECK2_DK")
            End Get
        End Property
        Friend ReadOnly Property CHECK3_DK As System.Drawing.Bitmap
            Get
                Return Blank("CHECK3_DK")
            End Get
        End Property
        Friend ReadOnly Property CHECK4_DK As System.Drawing.Bitmap
            Get
                Return Blank("CHECK4_DK")
            End Get
        End Property
        Friend ReadOnly Property COG_DK As System.Drawing.Bitmap
            Get
                Return Blank("COG_DK")
            End Get
        End Property
        Friend ReadOnly Property COLOR_DK As System.Drawing.Bitmap
            Get
                Return Blank("COLOR_DK")
            End Get
        End Property
        Friend ReadOnly Property COLUMNS_DK As System.Drawing.Bitmap
            Get
                Return Blank("COLUMNS_DK")
            End Get
        End Property
        Friend ReadOnly Property COPY_DK As System.Drawing.Bitmap
            Get
                Return Blank("COPY_DK")
            End Get
        End Property
        Friend ReadOnly Property CUT_DK As System.Drawing.Bitmap
            Get
                Return Blank("CUT_DK")
            End Get
        End Property
        Friend ReadOnly Property DOWNLOAD_DK As System.Drawing.Bitmap
            Get
                Return Blank("DOWNLOAD_DK")
            End Get
        End Property
        Friend ReadOnly Property EXCEL_DK As System.Drawing.Bitmap
            Get
                Return Blank("EXCEL_DK")
            End Get
        End Property
        Friend ReadOnly Property EXPORT_DK As System.Drawing.Bitmap
            Get
                Return Blank("EXPORT_DK")
            End Get
        End Property
        Friend ReadOnly Property FIND_DK As System.Drawing.Bitmap
            Get
                Return Blank("FIND_DK")
            End Get
        End Property
        Friend ReadOnly Property FIRST_DK As System.Drawing.Bitmap
            Get
                Return Blank("FIRST_DK")
            End Get
        End Property
        Friend ReadOnly Property FNTBLD_DK As System.Drawing.Bitmap
            Get
                Return Blank("FNTBLD_DK")
            End Get
        End Property
        Friend ReadOnly Property FNTITA_DK As System.Drawing.Bitmap
            Get
                Return Blank("FNTITA_DK")
            End Get
        End Property
        Friend ReadOnly Property FNTUND_DK As System.Drawing.Bitmap
            Get
                Return Blank("FNTUND_DK")
            End Get
        End Property
        Friend ReadOnly Property FORM_DK As System.Drawing.Bitmap
            Get
                Return Blank("FORM_DK")
            End Get
        End Property
        Friend ReadOnly Property GRAPH_DK As System.Drawing.Bitmap
            Get
                Return Blank("GRAPH_DK")
            End Get
        End Property
        Friend ReadOnly Property GRID_DK As System.Drawing.Bitmap
            Get
                Return Blank("GRID_DK")
            End Get
        End Property
        Friend ReadOnly Property HELP_DK As System.Drawing.Bitmap
            Get
                Return Blank("HELP_DK")
            End Get
        End Property
        Friend ReadOnly Property IMAGE_DK As System.Drawing.Bitmap
            Get
                Return Blank("IMAGE_DK")
            End Get
        End Property
        Friend ReadOnly Property INDENT_DK As System.Drawing.Bitmap
            Get
                Return Blank("INDENT_DK")
            End Get
        End Property
        Friend ReadOnly Property INFO_DK As System.Drawing.Bitmap
            Get
                Return Blank("INFO_DK")
            End Get
        End Property
        Friend ReadOnly Property INSTEXT_DK As System.Drawing.Bitmap
            Get
                Return Blank("INSTEXT_DK")
            End Get
        End Property
        Friend ReadOnly Property LAST_DK As System.Drawing.Bitmap
            Get
                Return Blank("LAST_DK")
            End Get
        End Property
        Friend ReadOnly Property NEW_DK As System.Drawing.Bitmap
            Get
                Return Blank("NEW_DK")
            End Get
        End Property
        Friend ReadOnly Property NEXT_DK As System.Drawing.Bitmap
            Get
                Return Blank("NEXT_DK")
            End Get
        End Property
        Friend ReadOnly Property OPEN_DK As System.Drawing.Bitmap
            Get
                Return Blank("OPEN_DK")
            End Get
        End Property
        Friend ReadOnly Property OUTDENT_DK As System.Drawing.Bitmap
            Get
                Return Blank("OUTDENT_DK")
            End Get
        End Property
        Friend ReadOnly Property PAINT_DK As System.Drawing.Bitmap
            Get
                Return Blank("PAINT_DK")
            End Get
        End Property
        Friend ReadOnly Property PASTE_DK As System.Drawing.Bitmap
            Get
                Return Blank("PASTE_DK")
            End Get
        End Property
        Friend ReadOnly Property PICKPT_DK As System.Drawing.Bitmap
            Get
                Return Blank("PICKPT_DK")
            End Get
        End Property
        Friend ReadOnly Property PICK_DK As System.Drawing.Bitmap
            Get
                Return Blank("PICK_DK")
            End Get
        End Property
        Friend ReadOnly Property POLYLOOP_DK As System.Drawing.Bitmap
            Get
                Return Blank("POLYLOOP_DK")
            End Get
        End Property
        Friend ReadOnly Property POWER_DK As System.Drawing.Bitmap
            Get
                Return Blank("POWER_DK")
            End Get
        End Property
        Friend ReadOnly Property PREV_DK As System.Drawing.Bitmap
            Get
                Return Blank("PREV_DK")
            End Get
        End Property
        Friend ReadOnly Property PRINT_DK As System.Drawing.Bitmap
            Get
                Return Blank("PRINT_DK")
            End Get
        End Property
        Friend ReadOnly Property RECTDASH_DK As System.Drawing.Bitmap
            Get
                Return Blank("RECTDASH_DK")
            End Get
        End Property
        Friend ReadOnly Property REDO_DK As System.Drawing.Bitmap
            Get
                Return Blank("REDO_DK")
            End Get
        End Property
        Friend ReadOnly Property REFRESH_DK As System.Drawing.Bitmap
            Get
                Return Blank("REFRESH_DK")
            End Get
        End Property
        Friend ReadOnly Property REVERSE_DK As System.Drawing.Bitmap
            Get
                Return Blank("REVERSE_DK")
            End Get
        End Property
        Friend ReadOnly Property ROWADD_DK As System.Drawing.Bitmap
            Get
                Return Blank("ROWADD_DK")
            End Get
        End Property
        Friend ReadOnly Property ROWBOT_DK As System.Drawing.Bitmap
            Get
                Return Blank("ROWBOT_DK")
            End Get
        End Property
        Friend ReadOnly Property ROWDEL_DK As System.Drawing.Bitmap
            Get
                Return Blank("ROWDEL_DK")
            End Get
        End Property
        Friend ReadOnly Property ROWDNN_DK As System.Drawing.Bitmap
            Get
                Return Blank("ROWDNN_DK")
            End Get
        End Property
        Friend ReadOnly Property ROWINS_DK As System.Drawing.Bitmap
            Get
                Return Blank("ROWINS_DK")
            End Get
        End Property
        Friend ReadOnly Property ROWTOP_DK As System.Drawing.Bitmap
            Get
                Return Blank("ROWTOP_DK")
            End Get
        End Property
        Friend ReadOnly Property ROWUPP_DK As System.Drawing.Bitmap
            Get
                Return Blank("ROWUPP_DK")
            End Get
        End Property
        Friend ReadOnly Property SAVE_DK As System.Drawing.Bitmap
            Get
                Return Blank("SAVE_DK")
            End Get
        End Property
        Friend ReadOnly Property SELECT_DK As System.Drawing.Bitmap
            Get
                Return Blank("SELECT_DK")
            End Get
        End Property
        Friend ReadOnly Property SORTASC_DK As System.Drawing.Bitmap
            Get
                Return Blank("SORTASC_DK")
            End Get
        End Property
        Friend ReadOnly Property UNDO_DK As System.Drawing.Bitmap
            Get
                Return Blank("UNDO_DK")
            End Get
        End Property
        Friend ReadOnly Property WORD_DK As System.Drawing.Bitmap
            Get
                Return Blank("WORD_DK")
            End Get
        End Property
        Friend ReadOnly Property ZOOMOBJ_DK As System.Drawing.Bitmap
            Get
                Return Blank("ZOOMOBJ_DK")
            End Get
        End Property
        ''' <summary>
        ''' Callers name these properties directly. Renaming one breaks each reference to it at
        ''' compile time, and a new image is added as one more property of this same shape.
        ''' </summary>
        Friend ReadOnly Property ZOOMRES_DK As System.Drawing.Bitmap
            Get
                Return Blank("ZOOMRES_DK")
            End Get
        End Property

    End Module

End Namespace
