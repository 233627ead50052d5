' Holds a set of drawing and tool settings as plain properties, each tagged with DisplayName,
' Category and Description so that a property grid can show them labeled and grouped under
' headings such as Alignment, Labels or Surface. Four folder-path properties carry a
' FolderNameEditor, so the grid opens a folder browser instead of a text box. The Point Symbol
' property uses PntSymCls. That converter builds its dropdown from the .dwg files found in
' MapDefault.GenPntFol each time the grid asks for the list, so the choices follow that folder's
' contents.
Imports System.ComponentModel
''' <summary>
''' Each property name starts with a three-letter prefix matching its Category (Ali, Dis, Gen, Geo,
''' Htm, Lbl, Par, Pnt, Sur). The values are auto-properties with no defaults set here, so a new
''' instance starts with Nothing strings, False flags and zero numbers until something fills them.
''' </summary>
Public Class MapSetClass

    Private VarLblSclFac As String

    ''' <summary>
    ''' The order of attributes inside the brackets does not matter; the grid reads DisplayName,
    ''' Category and Description by type, not by position.
    ''' </summary>
    <DisplayName("Station Format"), Category("Alignment"), Description("Format string for alignment (and other) station values.")> Public Property AliStaFmtValue As String

    <Category("Alignment"), DisplayName("Sta/Ofs Format"), Description("Format string for leader based labels.")> Public Property AliLeaFmtValue As String

    <Description("Turn off FIELDDISPLAY when generating fields."), Category("Display"), DisplayName("Field Display")> Public Property DisFldOffValue As Boolean

    <DisplayName("Glyth Display"), Category("Display"), Description("Controls visibility of temporary graphic markers.")> Public Property DisGlyTogValue As Boolean

    <Category("Display"), Description("Overrule built-in generation allowing 3dPolylines to display linetypes."), DisplayName("Polyline3d Ltype")> Public Property DisPlnLtpValue As Boolean

    <Category("General"), DisplayName("Bearing Spacer"), Description("Character(s) to use a spacer between bearing letters and numbers (default is single space).")> Public Property GenBrgSpcValue As String

    <Category("General"), DisplayName("Dynamic Update"), Description("Automatically update linked objects on change.")> Public Property GenDynUpdValue As Boolean

    ''' <summary>
    ''' The Editor attribute pairs FolderNameEditor with UITypeEditor, which gives the grid an
    ''' ellipsis button that opens a folder picker. The chosen path is stored as a plain string, and
    ''' this class does not check that the folder exists.
    ''' </summary>
    <DisplayName("Data Folder"), Category("General"), Description("Data folder containing default blocks in various categories."), Editor(GetType(System.Windows.Forms.Design.FolderNameEditor), GetType(System.Drawing.Design.UITypeEditor))> Public Property GenDatFolValue As String

    <Description("Folder containing variations on survey point blocks."), DisplayName("Point Folder"), Category("General"), Editor(GetType(System.Windows.Forms.Design.FolderNameEditor), GetType(System.Drawing.Design.UITypeEditor))> Public Property GenPntFolValue As String

    <Category("General"), Editor(GetType(System.Windows.Forms.Design.FolderNameEditor), GetType(System.Drawing.Design.UITypeEditor)), Description("Default (root) folder for drawing symbols."), DisplayName("Symbol Folder")> Public Property GenSymFolValue As String

    <Category("General"), Description("Default folder for downloaded content such as slippy tile images."), DisplayName("Web Folder"), Editor(GetType(System.Windows.Forms.Design.FolderNameEditor), GetType(System.Drawing.Design.UITypeEditor))> Public Property GenWebFolValue As String

    <Category("General"), Description("Use azimuths instead of bearings in entry and reports."), DisplayName("Use Azimuths")> Public Property GenUseAziValue As Boolean

    <Category("Geotech"), Description("Default block name for boreholes."), DisplayName("Borehole Block")> Public Property GeoBorBlkValue As String

    <DisplayName("Borehole Layer"), Category("Geotech"), Description("Default layer for new borehole inserts.")> Public Property GeoBorLayValue As String

    ''' <summary>
    ''' Single, so the grid parses the entry as a number and rejects text that does not convert.
    ''' </summary>
    <Category("Geotech"), Description("Default scale for new borehole inserts."), DisplayName("Borehole Scale")> Public Property GeoBorSclValue As Single

    <Category("Geotech"), Description("Block tag name for borehole identifier."), DisplayName("Borehole TagName")> Public Property GeoBorTagValue As String

    <Description("Default strata definition path + file."), DisplayName("Strata File Name"), Category("Geotech")> Public Property GeoCstFilValue As String

    <Description("Background color for all html based reports."), Category("HtmlParms"), DisplayName("Background Color")> Public Property HtmBakColValue As String

    <Description("Border color for all html based report tables."), DisplayName("Border Color"), Category("HtmlParms")> Public Property HtmBdrColValue As String

    <Description("Border color for all html based report text."), DisplayName("Foreground Color"), Category("HtmlParms")> Public Property HtmForColValue As String

    <DisplayName("Font Name"), Category("HtmlParms"), Description("Font name for all html based report text.")> Public Property HtmFntNamValue As String

    ''' <summary>
    ''' Font size is kept as a String rather than a number, so the grid accepts any text here
    ''' without conversion or range checks.
    ''' </summary>
    <Category("HtmlParms"), Description("Font size for all html based report text."), DisplayName("Font Size")> Public Property HtmFntSizValue As String

    <Category("Labels"), Description("Template for area labels, use \P for new line."), DisplayName("Area Template")> Public Property LblAreTplValue As String

    <Category("Labels"), DisplayName("Curve Top Line"), Description("Template for top line of curve label.")> Public Property LblCrvTopValue As String

    <DisplayName("Curve Bottom Line"), Category("Labels"), Description("Template for bottom line of curve label.")> Public Property LblCrvBotValue As String

    ''' <summary>
    ''' The minimum length is a String, so the grid does not check that it parses as a number;
    ''' whatever reads it must handle text that does not convert.
    ''' </summary>
    <DisplayName("Curve Minimum"), Description("Curved segments less than this length are labeled with tags instead of labels."), Category("Labels")> Public Property LblCrvMinValue As String

    ''' <summary>
    ''' Also held as text; the 1.0 default in the description is not assigned anywhere in this
    ''' class.
    ''' </summary>
    <Description("Controls the looseness of characters around curve labels (default = 1.0, smaller number equals tighter text)."), Category("Labels"), DisplayName("Curve Spacing")> Public Property LblCrvSpcValue As String

    <DisplayName("Linear Block"), Description("Block definition to use for linear labels (must reside in the data folder)."), Category("Labels")> Public Property LblLinBlkValue As String

    <DisplayName("Linear Visibility"), Category("Labels"), Description("Default block visibility parameter (dynamic block must be used).")> Public Property LblLinVisValue As String

    <Description("Template for top line of linear label (like direction/distance)."), DisplayName("Linear Top Line"), Category("Labels")> Public Property LblLinTopValue As String

    <Description("Template for bottom line of linear label (like direction/distance)."), DisplayName("Linear Bottom Line"), Category("Labels")> Public Property LblLinBotValue As String

    <DisplayName("Linear Minimum"), Description("Straight segments less than this length are labeled with tags instead of labels."), Category("Labels")> Public Property LblLinMinValue As String

    <Description("Template for coordinate leader labels, use \P for new line."), DisplayName("Leader Coord"), Category("Labels")> Public Property LblLeaCrdValue As String

    <DisplayName("Leader Curve"), Category("Labels"), Description("Template for leader labels on curve segments, use \P for new line.")> Public Property LblLeaCrvValue As String

    <Description("Template for leader labels on linear segments, use \P for new line."), Category("Labels"), DisplayName("Leader Linear")> Public Property LblLeaLinValue As String

    <Description("Default template for slope labels."), DisplayName("Slope Template"), Category("Labels")> Public Property LblSlpTplValue As String

    ''' <summary>
    ''' Shares the DisplayName "TextSize Update" with PntSizUpdValue. The grid tells the two apart
    ''' only because they sit under different categories (Labels versus Points).
    ''' </summary>
    <Description("Resize existing labels when the TextSize variable changes."), DisplayName("TextSize Update"), Category("Labels")> Public Property LblSizUpdValue As Boolean

    <Category("Labels"), Description("Orient labels to text readability (toward east) to avoid upside down labels."), DisplayName("Text Orientation")> Public Property LblTxtOriValue As Boolean

    <DisplayName("Include Extended"), Description("Included extended parcel information in reports."), Category("Parcels")> Public Property ParIncExtValue As Boolean

    <DisplayName("Attribute Name Tags"), Category("Points"), Description("Attribute tags qualifying as point names (separate with commas).")> Public Property PntAttNamValue As String

    <Category("Points"), Description("Attribute tags qualifying as point descriptions (separate with commas)."), DisplayName("Attribute Desc Tags")> Public Property PntAttDesValue As String

    <Category("Points"), Description("Attribute tags qualifying as point elevations (separate with commas)."), DisplayName("Attribute Elev Tags")> Public Property PntAttElvValue As String

    ''' <summary>
    ''' A plain Integer with no range attribute, so the grid will accept zero or negative counts;
    ''' any limit has to be applied where the value is used.
    ''' </summary>
    <DisplayName("Decimal Tolerance"), Category("Points"), Description("The number of decimal place rounding for point coordinates to be considered equal.")> Public Property PntDecTolValue As Integer

    <DisplayName("Description Prompts"), Description("Prompt for descriptions when creating points (command line tools)."), Category("Points")> Public Property PntPmtDesValue As Boolean

    <DisplayName("Elevation Prompts"), Description("Prompt for elevations when creating points (command line tools)."), Category("Points")> Public Property PntPmtElvValue As Boolean

    ''' <summary>
    ''' The TypeConverter attribute turns this string into a dropdown filled by PntSymCls. The list
    ''' comes from MapDefault.GenPntFol, not from GenPntFolValue on the object being edited.
    ''' </summary>
    <TypeConverter(GetType(PntSymCls)), Description("Select the default point block for future placement."), Category("Points"), DisplayName("Point Symbol")> Public Property PntSymNamValue As String

    <Description("Resize existing points when the TextSize variable changes."), DisplayName("TextSize Update"), Category("Points")> Public Property PntSizUpdValue As Boolean

    <DisplayName("Text File Format"), Description("Default format for point file operations such as read."), Category("Points")> Public Property PntTxtFmtValue As String

    ''' <summary>
    ''' The 1-254 range appears only in the description; nothing in this class enforces it, so
    ''' out-of-range integers are stored as entered.
    ''' </summary>
    <Description("Default color number (1-254) for major contours or major contour layers created."), Category("Surface"), DisplayName("Contour Color (Major)")> Public Property SurColMajValue As Integer

    <Description("Default color number (1-254) for minor contours or minor contour layers created."), DisplayName("Contour Color (Minor)"), Category("Surface")> Public Property SurColMinValue As Integer

    <Description("When generating surfaces (stored in drawing), generate bounding corner geometry."), Category("Surface"), DisplayName("Draw Bounding Corners")> Public Property SurDrwBndValue As Boolean

    <Description("When generating surfaces (stored in drawing), generate tin triangles geometry."), DisplayName("Draw TIN Geometry"), Category("Surface")> Public Property SurDrwTinValue As Boolean

    ''' <summary>
    ''' Integer with no lower bound here, so zero or a negative maximum is accepted by the grid
    ''' unchanged.
    ''' </summary>
    <DisplayName("Draw SubDMesh Maximum"), Description("When generating surfaces (stored in drawing), the maximum number of triangles for SubDMesh."), Category("Surface")> Public Property SurDrwMaxValue As Integer

    <Description("When generating surfaces (stored in drawing), generate contour geometry."), DisplayName("Draw TIN Contours"), Category("Surface")> Public Property SurDrwConValue As Boolean

    ''' <summary>
    ''' Single, so fractional intervals such as 0.5 are allowed; the grid does not stop a zero or
    ''' negative value.
    ''' </summary>
    <DisplayName("Draw Contour Interval"), Category("Surface"), Description("When generating contours, the minor interval to use (major = 5x).")> Public Property SurDrwIntValue As Single

    <DisplayName("Spot Elevation Format"), Category("Surface"), Description("Format string for spot elevations (foot mark must be escaped, use example 0.0\' for feet at one decimal place.")> Public Property SurSptFmtValue As String

End Class
''' <summary>
''' Supplies the grid with a fixed list of point block names for a string property. The grid first
''' checks GetStandardValuesSupported, then calls GetStandardValues to fill the dropdown, and
''' GetStandardValuesExclusive makes that list the only allowed input.
''' </summary>
Public Class PntSymCls
    Inherits StringConverter
    ' specify standard values - in this case points blocks in the default folder
    Public Overrides Function GetStandardValues(context As ITypeDescriptorContext) As StandardValuesCollection 'override collection of items
        ' get files in default point folder
        Dim SymFil() As String = If(IO.Directory.Exists(MapDefault.GenPntFol), IO.Directory.GetFiles(MapDefault.GenPntFol, "*.dwg"), New String() {}) 'get array of files
        ' If the folder is missing, the array is empty and the loop does nothing, so the dropdown
        ' shows no entries rather than raising an error.
        For index As Integer = 0 To SymFil.Length - 1
            ' Overwrites each full path in place with its bare name, e.g. a folder entry ending in
            ' "\Circle.dwg" becomes "Circle". Two files differing only in extension case would
            ' therefore give duplicate names.
            SymFil(index) = IO.Path.GetFileNameWithoutExtension(SymFil(index)) ' reduce path to file name
        Next
        ' The list order is whatever Directory.GetFiles returned, which is not guaranteed to be
        ' sorted.
        Return New StandardValuesCollection(SymFil) 'return new collection
    End Function
    ''' <summary>
    ''' Returning True is what makes the grid request the list at all; with False the property would
    ''' stay a free-text box.
    ''' </summary>
    Public Overrides Function GetStandardValuesSupported(context As ITypeDescriptorContext) As Boolean
        Return True
    End Function ' indicates standard list is supported
    ''' <summary>
    ''' True makes the dropdown read-only, so a user cannot type a block name that is not currently
    ''' in the folder. A value already stored that no longer matches a file can still be shown, but
    ''' it cannot be re-entered by typing.
    ''' </summary>
    Public Overrides Function GetStandardValuesExclusive(context As ITypeDescriptorContext) As Boolean
        Return True
    End Function ' indicates that list is all there is to choose from
End Class
