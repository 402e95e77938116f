' The part's icons: blank placeholder bitmaps (no image files ship with the project).
' With RootNamespace LunchBox this is LunchBox.My.Resources, which My.Resources.X in the files names.
Namespace My.Resources
    ''' <summary>
    ''' Each property has an initializer, so all 22 bitmaps are created together the first time any
    ''' member of the module is read. Every later read returns that same instance, so disposing one
    ''' would break each later use of it.
    ''' </summary>
    Friend Module Resources
        ''' <summary>
        ''' The pixels of a new Bitmap(width, height) start fully transparent, so each icon draws
        ''' nothing. 24 by 24 is the size Grasshopper uses for component icons.
        ''' </summary>
        Friend ReadOnly Property WF_CreateXML As System.Drawing.Bitmap = New System.Drawing.Bitmap(24, 24)
        Friend ReadOnly Property WF_ReadXML As System.Drawing.Bitmap = New System.Drawing.Bitmap(24, 24)
        Friend ReadOnly Property MATH_PlatoCube As System.Drawing.Bitmap = New System.Drawing.Bitmap(24, 24)
        Friend ReadOnly Property MATH_PlatoDodec As System.Drawing.Bitmap = New System.Drawing.Bitmap(24, 24)
        Friend ReadOnly Property MATH_PlatoOcta As System.Drawing.Bitmap = New System.Drawing.Bitmap(24, 24)
        Friend ReadOnly Property MATH_PlatoTetra As System.Drawing.Bitmap = New System.Drawing.Bitmap(24, 24)
        Friend ReadOnly Property PANEL_HexCells As System.Drawing.Bitmap = New System.Drawing.Bitmap(24, 24)
        Friend ReadOnly Property PANEL_QuadGrid As System.Drawing.Bitmap = New System.Drawing.Bitmap(24, 24)
        Friend ReadOnly Property PANEL_QuadRand As System.Drawing.Bitmap = New System.Drawing.Bitmap(24, 24)
        Friend ReadOnly Property PANEL_QuadStag As System.Drawing.Bitmap = New System.Drawing.Bitmap(24, 24)
        Friend ReadOnly Property PANEL_SkewQuad As System.Drawing.Bitmap = New System.Drawing.Bitmap(24, 24)
        Friend ReadOnly Property PANEL_Tri As System.Drawing.Bitmap = New System.Drawing.Bitmap(24, 24)
        Friend ReadOnly Property STRUCT_BraceGrid1D As System.Drawing.Bitmap = New System.Drawing.Bitmap(24, 24)
        Friend ReadOnly Property STRUCT_Diagrid As System.Drawing.Bitmap = New System.Drawing.Bitmap(24, 24)
        Friend ReadOnly Property STRUCT_Grid As System.Drawing.Bitmap = New System.Drawing.Bitmap(24, 24)
        Friend ReadOnly Property WF_XLRead As System.Drawing.Bitmap = New System.Drawing.Bitmap(24, 24)
        Friend ReadOnly Property WF_XLWrite As System.Drawing.Bitmap = New System.Drawing.Bitmap(24, 24)
        Friend ReadOnly Property WF_LaunchApp As System.Drawing.Bitmap = New System.Drawing.Bitmap(24, 24)
        Friend ReadOnly Property WF_LayerRef As System.Drawing.Bitmap = New System.Drawing.Bitmap(24, 24)
        Friend ReadOnly Property WF_RhinoCommand As System.Drawing.Bitmap = New System.Drawing.Bitmap(24, 24)
        Friend ReadOnly Property WF_ExportMesh As System.Drawing.Bitmap = New System.Drawing.Bitmap(24, 24)
        ''' <summary>
        ''' This is the only bitmap not sized 24 by 24. At 266 by 50 it is far wider than tall, and
        ''' like the others it is blank.
        ''' </summary>
        Friend ReadOnly Property LogoSMALL1 As System.Drawing.Bitmap = New System.Drawing.Bitmap(266, 50)
    End Module
End Namespace
