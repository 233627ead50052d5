' A settings object meant for display in a PropertyGrid or another TypeDescriptor-based editor.
' Its attributes set each row's caption, category group and help text, and none of that changes
' the stored values. Folder settings open a folder browser, and the point symbol row gets its
' dropdown from PntSymCls. PntSymCls does not read this object's own Point Folder value. It reads
' the folder path in MapDefault.GenPntFol each time the list is shown, so the two stay separate
' unless other code copies one into the other.
Imports System.ComponentModel
Imports System.Drawing.Design
Imports System.IO
Imports System.Windows.Forms.Design

''' <summary>
''' Every setting is an auto-implemented property with no validation, no defaults and no change
''' notification, so it holds whatever the grid or calling code last assigned. The text the user
''' sees comes from DisplayName, not from the abbreviated property names, so renaming a property
''' leaves the grid unchanged. Renaming a property may break any code that reads or writes it by
''' name.
''' </summary>
Public Class MapSetClass
    '====================================================================================
#Disable Warning IDE1006 ' Naming Styles

#Region "=====Variables"

    Private VarLblSclFac As String

    <DisplayName("Station Format"),
    Category("Alignment"),
    Description("Format string for alignment (and other) station values.")>
    Public Property AliStaFmtValue As String

    <DisplayName("Sta/Ofs Format"),
    Category("Alignment"),
    Description("Format string for leader based labels.")>
    Public Property AliLeaFmtValue As String

    <DisplayName("Field Display"),
    Category("Display"),
    Description("Turn off FIELDDISPLAY when generating fields.")>
    Public Property DisFldOffValue As Boolean

    <DisplayName("Glyth Display"),
    Category("Display"),
    Description("Controls visibility of temporary graphic markers.")>
    Public Property DisGlyTogValue As Boolean

    <DisplayName("Polyline3d Ltype"),
    Category("Display"),
    Description("Overrule built-in generation allowing 3dPolylines to display linetypes.")>
    Public Property DisPlnLtpValue As Boolean

    <DisplayName("Bearing Spacer"),
    Category("General"),
    Description("Character(s) to use a spacer between bearing letters and numbers (default is single space).")>
    Public Property GenBrgSpcValue As String

    <DisplayName("Dynamic Update"),
    Category("General"),
    Description("Automatically update linked objects on change.")>
    Public Property GenDynUpdValue As Boolean

    ''' <summary>
    ''' The Editor attribute adds a browse button that opens a folder picker, but the value is still
    ''' a plain string. Typed text is accepted as is, and nothing in this class checks that the
    ''' folder exists.
    ''' </summary>
    <DisplayName("Data Folder"),
    Category("General"),
    Description("Data folder containing default blocks in various categories."),
    Editor(GetType(FolderNameEditor), GetType(UITypeEditor))>
    Public Property GenDatFolValue As String

    ''' <summary>
    ''' The Point Symbol dropdown does not read this property. PntSymCls lists files from
    ''' MapDefault.GenPntFol, so editing this row has no effect on that list until MapDefault holds
    ''' the same path.
    ''' </summary>
    <DisplayName("Point Folder"),
    Category("General"),
    Description("Folder containing variations on survey point blocks."),
    Editor(GetType(FolderNameEditor), GetType(UITypeEditor))>
    Public Property GenPntFolValue As String

    <DisplayName("Symbol Folder"),
    Category("General"),
    Description("Default (root) folder for drawing symbols."),
    Editor(GetType(FolderNameEditor), GetType(UITypeEditor))>
    Public Property GenSymFolValue As String

    <DisplayName("Web Folder"),
    Category("General"),
    Description("Default folder for downloaded content such as slippy tile images."),
    Editor(GetType(FolderNameEditor), GetType(UITypeEditor))>
    Public Property GenWebFolValue As String

    <DisplayName("Use Azimuths"),
    Category("General"),
    Description("Use azimuths instead of bearings in entry and reports.")>
    Public Property GenUseAziValue As Boolean

    <DisplayName("Borehole Block"),
    Category("Geotech"),
    Description("Default block name for boreholes.")>
    Public Property GeoBorBlkValue As String

    <DisplayName("Borehole Layer"),
    Category("Geotech"),
    Description("Default layer for new borehole inserts.")>
    Public Property GeoBorLayValue As String

    ''' <summary>
    ''' Because the type is Single, the grid converts the typed text with the standard numeric
    ''' converter and rejects input that is not a number. It does accept zero or negative scales,
    ''' since no range is enforced here.
    ''' </summary>
    <DisplayName("Borehole Scale"),
    Category("Geotech"),
    Description("Default scale for new borehole inserts.")>
    Public Property GeoBorSclValue As Single

    <DisplayName("Borehole TagName"),
    Category("Geotech"),
    Description("Block tag name for borehole identifier.")>
    Public Property GeoBorTagValue As String

    <DisplayName("Strata File Name"),
    Category("Geotech"),
    Description("Default strata definition path + file.")>
    Public Property GeoCstFilValue As String

    <DisplayName("Background Color"),
    Category("HtmlParms"),
    Description("Background color for all html based reports.")>
    Public Property HtmBakColValue As String

    <DisplayName("Border Color"),
    Category("HtmlParms"),
    Description("Border color for all html based report tables.")>
    Public Property HtmBdrColValue As String

    <DisplayName("Foreground Color"),
    Category("HtmlParms"),
    Description("Border color for all html based report text.")>
    Public Property HtmForColValue As String

    <DisplayName("Font Name"),
    Category("HtmlParms"),
    Description("Font name for all html based report text.")>
    Public Property HtmFntNamValue As String

    <DisplayName("Font Name"),
    Category("HtmlParms"),
    Description("Font name for all html based report text.")>
    Public Property HtmFntSizValue As String

    <DisplayName("Area Template"),
    Category("Labels"),
    Description("Template for area labels, use \P for new line.")>
    Public Property LblAreTplValue As String

    <DisplayName("Curve Top Line"),
    Category("Labels"),
    Description("Template for top line of curve label.")>
    Public Property LblCrvTopValue As String

    <DisplayName("Curve Bottom Line"),
    Category("Labels"),
    Description("Template for bottom line of curve label.")>
    Public Property LblCrvBotValue As String

    ''' <summary>
    ''' The minimum is stored as a String, not as a number, so the grid accepts any text here.
    ''' Whether "abc" or an empty value is usable depends entirely on the code that parses it.
    ''' </summary>
    <DisplayName("Curve Minimum"),
    Category("Labels"),
    Description("Curved segments less than this length are labeled with tags instead of labels.")>
    Public Property LblCrvMinValue As String

    ''' <summary>
    ''' This is also a String, so a value such as 0.8 is kept as the text "0.8". Parsing it can
    ''' depend on the culture's decimal separator, and nothing here checks that.
    ''' </summary>
    <DisplayName("Curve Spacing"),
    Category("Labels"),
    Description("Controls the looseness of characters around curve labels (default = 1.0, smaller number equals tighter text).")>
    Public Property LblCrvSpcValue As String

    <DisplayName("Linear Block"),
    Category("Labels"),
    Description("Block definition to use for linear labels (must reside in the data folder).")>
    Public Property LblLinBlkValue As String

    <DisplayName("Linear Visibility"),
    Category("Labels"),
    Description("Default block visibility parameter (dynamic block must be used).")>
    Public Property LblLinVisValue As String

    <DisplayName("Linear Top Line"),
    Category("Labels"),
    Description("Template for top line of linear label (like direction/distance).")>
    Public Property LblLinTopValue As String

    <DisplayName("Linear Bottom Line"),
    Category("Labels"),
    Description("Template for bottom line of linear label (like direction/distance).")>
    Public Property LblLinBotValue As String

    <DisplayName("Linear Minimum"),
    Category("Labels"),
    Description("Straight segments less than this length are labeled with tags instead of labels.")>
    Public Property LblLinMinValue As String

    <DisplayName("Leader Coord"),
    Category("Labels"),
    Description("Template for coordinate leader labels, use \P for new line.")>
    Public Property LblLeaCrdValue As String

    <DisplayName("Leader Curve"),
    Category("Labels"),
    Description("Template for leader labels on curve segments, use \P for new line.")>
    Public Property LblLeaCrvValue As String

    <DisplayName("Leader Linear"),
    Category("Labels"),
    Description("Template for leader labels on linear segments, use \P for new line.")>
    Public Property LblLeaLinValue As String

    <DisplayName("Slope Template"),
    Category("Labels"),
    Description("Default template for slope labels.")>
    Public Property LblSlpTplValue As String

    <DisplayName("TextSize Update"),
    Category("Labels"),
    Description("Resize existing labels when the TextSize variable changes.")>
    Public Property LblSizUpdValue As Boolean

    <DisplayName("Text Orientation"),
    Category("Labels"),
    Description("Orient labels to text readability (toward east) to avoid upside down labels.")>
    Public Property LblTxtOriValue As Boolean

    <DisplayName("Include Extended"),
    Category("Parcels"),
    Description("Included extended parcel information in reports.")>
    Public Property ParIncExtValue As Boolean

    <DisplayName("Attribute Name Tags"),
    Category("Points"),
    Description("Attribute tags qualifying as point names (separate with commas).")>
    Public Property PntAttNamValue As String

    <DisplayName("Attribute Desc Tags"),
    Category("Points"),
    Description("Attribute tags qualifying as point descriptions (separate with commas).")>
    Public Property PntAttDesValue As String

    <DisplayName("Attribute Elev Tags"),
    Category("Points"),
    Description("Attribute tags qualifying as point elevations (separate with commas).")>
    Public Property PntAttElvValue As String

    ''' <summary>
    ''' This is a plain Integer with no bounds, so zero or a negative count is stored as typed. Any
    ''' range rule must be applied where the value is used.
    ''' </summary>
    <DisplayName("Decimal Tolerance"),
    Category("Points"),
    Description("The number of decimal place rounding for point coordinates to be considered equal.")>
    Public Property PntDecTolValue As Integer

    <DisplayName("Description Prompts"),
    Category("Points"),
    Description("Prompt for descriptions when creating points (command line tools).")>
    Public Property PntPmtDesValue As Boolean

    <DisplayName("Elevation Prompts"),
    Category("Points"),
    Description("Prompt for elevations when creating points (command line tools).")>
    Public Property PntPmtElvValue As Boolean

    ''' <summary>
    ''' The TypeConverter swaps the text box for a dropdown filled from the point folder. The stored
    ''' value is a bare drawing name, without folder or extension. For example, a file Tri.dwg in
    ''' that folder is stored as Tri, so the caller must add the folder and the extension back to
    ''' locate the file.
    ''' </summary>
    <DisplayName("Point Symbol"),
    Category("Points"),
    Description("Select the default point block for future placement."),
    TypeConverter(GetType(PntSymCls))>
    Public Property PntSymNamValue As String

    <DisplayName("TextSize Update"),
    Category("Points"),
    Description("Resize existing points when the TextSize variable changes.")>
    Public Property PntSizUpdValue As Boolean

    <DisplayName("Text File Format"),
    Category("Points"),
    Description("Default format for point file operations such as read.")>
    Public Property PntTxtFmtValue As String

    ''' <summary>
    ''' The 1 to 254 range in the description is not enforced. The grid's Integer conversion accepts
    ''' any whole number, so out-of-range values reach the code that uses them.
    ''' </summary>
    <DisplayName("Contour Color (Major)"),
    Category("Surface"),
    Description("Default color number (1-254) for major contours or major contour layers created.")>
    Public Property SurColMajValue As Integer

    <DisplayName("Contour Color (Minor)"),
    Category("Surface"),
    Description("Default color number (1-254) for minor contours or minor contour layers created.")>
    Public Property SurColMinValue As Integer

    <DisplayName("Draw Bounding Corners"),
    Category("Surface"),
    Description("When generating surfaces (stored in drawing), generate bounding corner geometry.")>
    Public Property SurDrwBndValue As Boolean

    <DisplayName("Draw TIN Geometry"),
    Category("Surface"),
    Description("When generating surfaces (stored in drawing), generate tin triangles geometry.")>
    Public Property SurDrwTinValue As Boolean

    ''' <summary>
    ''' This is an Integer with no bounds set here, so zero or a negative maximum is accepted as
    ''' typed.
    ''' </summary>
    <DisplayName("Draw SubDMesh Maximum"),
    Category("Surface"),
    Description("When generating surfaces (stored in drawing), the maximum number of triangles for SubDMesh.")>
    Public Property SurDrwMaxValue As Integer

    <DisplayName("Draw TIN Contours"),
    Category("Surface"),
    Description("When generating surfaces (stored in drawing), generate contour geometry.")>
    Public Property SurDrwConValue As Boolean

    ''' <summary>
    ''' This is the minor interval only, and the major interval is derived from it. For example, a
    ''' value of 2.0 gives minor contours every 2.0 units and major contours every 10.0. A value of
    ''' zero or a negative value is not rejected here.
    ''' </summary>
    <DisplayName("Draw Contour Interval"),
    Category("Surface"),
    Description("When generating contours, the minor interval to use (major = 5x).")>
    Public Property SurDrwIntValue As Single

    ''' <summary>
    ''' In .NET custom numeric formats an apostrophe starts quoted literal text, which is why the
    ''' foot mark has to be written as \'. With that escape, 0.0\' formats 12.34 as 12.3'.
    ''' </summary>
    <DisplayName("Spot Elevation Format"),
    Category("Surface"),
    Description("Format string for spot elevations (foot mark must be escaped, use example 0.0\' for feet at one decimal place.")>
    Public Property SurSptFmtValue As String
#Enable Warning IDE1006 ' Naming Styles

#End Region

    '====================================================================================
End Class
''' <summary>
''' ComboBox selections can be replaced with a changing selection based on changing folder contents.  This is different from an enumeration
''' because the selection changes after initial load.
''' </summary>
Public Class PntSymCls : Inherits StringConverter
    ''' <summary>
    ''' The grid calls this whenever it builds the dropdown. The context argument is ignored, so the
    ''' list depends only on MapDefault.GenPntFol at that moment and is the same for every object
    ''' being edited.
    ''' </summary>
    Public Overrides Function GetStandardValues(
        context As ITypeDescriptorContext) As TypeConverter.StandardValuesCollection
        ' Only the top level of the point folder is searched, and it is re-read each time the
        ' dropdown opens, so added or removed drawings show up without reloading the settings. A
        ' missing folder or an empty path gives an empty list.
        ' File order is not guaranteed to be sorted.
        Dim strArr As String() = If(Directory.Exists(MapDefault.GenPntFol), Directory.GetFiles(MapDefault.GenPntFol, "*.dwg"), New String() {})
        ' This rewrites the array in place, turning each full path into its file name without the
        ' extension. For example, a path ending in \Pts\Tri.dwg becomes Tri, which matches the
        ' form stored in PntSymNamValue.
        For index As Integer = 0 To strArr.Length - 1
            strArr(index) = Path.GetFileNameWithoutExtension(strArr(index))
        Next
        ' The array of names is wrapped as the list of dropdown choices, in the same order the
        ' directory listing returned them.
        Return New TypeConverter.StandardValuesCollection(strArr)
    End Function
    ''' <summary>
    ''' Returning True tells the grid to show a dropdown at all. Without this the row would be a
    ''' plain text box, and GetStandardValues would not be used.
    ''' </summary>
    Public Overrides Function GetStandardValuesSupported(context As ITypeDescriptorContext) As Boolean
        Return True
    End Function
    ''' <summary>
    ''' Returning True makes the list exclusive, so the grid allows only a value from the dropdown
    ''' and not typed text. If the folder is missing or empty there is nothing to pick, although a
    ''' previously stored name is still shown.
    ''' </summary>
    Public Overrides Function GetStandardValuesExclusive(context As ITypeDescriptorContext) As Boolean
        Return True
    End Function
End Class
