' Holds the program's map settings as one object laid out for a Windows Forms PropertyGrid, and
' supplies the list of choices for one of them. MapSetClass pairs each private field with a public
' property. Each property's Category, DisplayName and Description attributes decide where the grid
' groups the setting, what label it shows and what help text appears under it. The four General
' folder settings open a folder picker through FolderNameEditor. The point symbol setting is bound
' to PntSymCls, which fills a drop-down from the .dwg files in a point folder. The properties only
' store and return values, so loading, saving and checking them are left to whatever code creates
' and fills the instance.
Imports System.ComponentModel
Imports System.IO
''' <summary>
''' Every property below follows one pattern: the setter copies the passed value into its field and
''' the getter hands it back, with no range check, trimming, change event or file access. Whatever
''' the grid or a caller assigns, including Nothing or an empty string, is kept as is.
''' </summary>
Public Class MapSetClass
    ''' <summary>
    ''' Fields are never initialised here, so until something assigns them the String fields read
    ''' back as Nothing, the Boolean ones as False and the Integer and Single ones as 0. Callers
    ''' reading a fresh instance must cope with those values.
    ''' </summary>
    Private VarAliStaFmt As String
    Private VarAliLeaFmt As String
    Private VarDisGlyTog As Boolean
    Private VarDisFldOff As Boolean
    Private VarDisPlnLtp As Boolean
    Private VarGenBrgSpc As String
    Private VarGenDatFol As String
    Private VarGenDynUpd As Boolean
    Private VarGenPntFol As String
    Private VarGenSymFol As String
    Private VarGenUseAzi As Boolean
    Private VarGenWebFol As String
    Private VarGeoBorBlk As String
    Private VarGeoBorLay As String
    Private VarGeoBorScl As Single
    Private VarGeoBorTag As String
    Private VarGeoCstFil As String
    Private VarHtmBakCol As String
    Private VarHtmBdrCol As String
    Private VarHtmForCol As String
    Private VarHtmFntNam As String
    Private VarHtmFntSiz As String
    Private VarLblAreTpl As String
    Private VarLblLeaCrd As String
    Private VarLblCrvTop As String
    Private VarLblCrvBot As String
    ''' <summary>
    ''' The minimum lengths and the spacing factor are held as text rather than numbers, so nothing
    ''' here stops a non-numeric entry, and any conversion to a number has to happen wherever the
    ''' value is read.
    ''' </summary>
    Private VarLblCrvMin As String
    Private VarLblCrvSpc As String
    Private VarLblLinBlk As String
    Private VarLblLinVis As String
    Private VarLblLinTop As String
    Private VarLblLinBot As String
    Private VarLblLinMin As String
    Private VarLblLeaCrv As String
    Private VarLblLeaLin As String
    Private VarLblSlpTpl As String
    Private VarLblSclFac As String
    Private VarLblSizUpd As Boolean
    Private VarLblTxtOri As Boolean
    Private VarParIncExt As Boolean
    Private VarPntAttNam As String
    Private VarPntAttDes As String
    Private VarPntAttElv As String
    Private VarPntSymNam As String
    Private VarPntDecTol As Integer
    Private VarPntPmtDes As Boolean
    Private VarPntPmtElv As Boolean
    Private VarPntSizUpd As Boolean
    Private VarPntTxtFmt As String
    ''' <summary>
    ''' Colour numbers are plain Integers; the 1-254 range named in the grid descriptions is not
    ''' enforced by the setters, so any code that uses them has to keep or check that range itself.
    ''' </summary>
    Private VarSurColMaj As Integer
    Private VarSurColMin As Integer
    Private VarSurDrwCon As Boolean
    Private VarSurDrwInt As Single
    Private VarSurDrwMax As Integer
    Private VarSurDrwBnd As Boolean
    Private VarSurDrwTin As Boolean
    Private VarSurSptFmt As String
    ''' <summary>
    ''' Attribute order does not matter, because the grid reads Category, DisplayName and
    ''' Description by type; they appear in differing orders across the properties with the same
    ''' effect.
    ''' </summary>
    <Description("Format string for alignment (and other) station values.")>
    <DisplayName("Station Format")>
    <Category("Alignment")>
    Public Property AliStaFmtValue As String
        Set(ByVal VarPassed As String)
            VarAliStaFmt = VarPassed
        End Set
        Get
            ' Assigning to the property's own name inside Get sets the value returned, in the
            ' older VB style; it does not call the setter or recurse into the getter.
            AliStaFmtValue = VarAliStaFmt
        End Get
    End Property
    <Category("Alignment")>
    <Description("Format string for leader based labels.")>
    <DisplayName("Sta/Ofs Format")>
    Public Property AliLeaFmtValue As String
        Set(ByVal VarPassed As String)
            VarAliLeaFmt = VarPassed
        End Set
        Get
            AliLeaFmtValue = VarAliLeaFmt
        End Get
    End Property
    ''' <summary>
    ''' DisplayNameAttribute and DisplayName name the same attribute class, since VB lets the
    ''' Attribute suffix be dropped, so both spellings used in this class behave alike.
    ''' </summary>
    <Description("Turn off FIELDDISPLAY when generating fields.")>
    <DisplayNameAttribute("Field Display")>
    <Category("Display")>
    Public Property DisFldOffValue As Boolean
        Set(ByVal VarPassed As Boolean)
            VarDisFldOff = VarPassed
        End Set
        Get
            DisFldOffValue = VarDisFldOff
        End Get
    End Property
    <Description("Controls visibility of temporary graphic markers.")>
    <Category("Display")>
    <DisplayNameAttribute("Glyth Display")>
    Public Property DisGlyTogValue As Boolean
        Set(ByVal VarPassed As Boolean)
            VarDisGlyTog = VarPassed
        End Set
        Get
            DisGlyTogValue = VarDisGlyTog
        End Get
    End Property
    <DisplayNameAttribute("Polyline3d Ltype")>
    <Description("Overrule built-in generation allowing 3dPolylines to display linetypes.")>
    <Category("Display")>
    Public Property DisPlnLtpValue As Boolean
        Set(ByVal VarPassed As Boolean)
            VarDisPlnLtp = VarPassed
        End Set
        Get
            DisPlnLtpValue = VarDisPlnLtp
        End Get
    End Property
    ''' <summary>
    ''' Stored exactly as entered, including leading or trailing spaces, since nothing trims it; an
    ''' empty string is kept too, distinct from the Nothing held before any assignment.
    ''' </summary>
    <DisplayNameAttribute("Bearing Spacer")>
    <Category("General")>
    <Description("Character(s) to use a spacer between bearing letters and numbers (default is single space).")>
    Public Property GenBrgSpcValue As String
        Set(ByVal VarPassed As String)
            VarGenBrgSpc = VarPassed
        End Set
        Get
            GenBrgSpcValue = VarGenBrgSpc
        End Get
    End Property
    <DisplayNameAttribute("Dynamic Update")>
    <Category("General")>
    <Description("Automatically update linked objects on change.")>
    Public Property GenDynUpdValue As Boolean
        Set(ByVal VarPassed As Boolean)
            VarGenDynUpd = VarPassed
        End Set
        Get
            GenDynUpdValue = VarGenDynUpd
        End Get
    End Property
    ''' <summary>
    ''' The Editor attribute gives this string an ellipsis button in the grid that opens a folder
    ''' browser. The chosen path is stored as text, with no check here that the folder exists.
    ''' </summary>
    <Description("Data folder containing default blocks in various categories.")>
    <Category("General")>
    <Editor(GetType(System.Windows.Forms.Design.FolderNameEditor),
        GetType(System.Drawing.Design.UITypeEditor))>
    <DisplayNameAttribute("Data Folder")>
    Public Property GenDatFolValue As String
        Set(ByVal VarPassed As String)
            VarGenDatFol = VarPassed
        End Set
        Get
            GenDatFolValue = VarGenDatFol
        End Get
    End Property
    <DisplayNameAttribute("Point Folder")>
    <Category("General")>
    <Editor(GetType(System.Windows.Forms.Design.FolderNameEditor),
        GetType(System.Drawing.Design.UITypeEditor))>
    <Description("Folder containing variations on survey point blocks.")>
    Public Property GenPntFolValue As String
        Set(ByVal VarPassed As String)
            VarGenPntFol = VarPassed
        End Set
        Get
            GenPntFolValue = VarGenPntFol
        End Get
    End Property
    <Editor(GetType(System.Windows.Forms.Design.FolderNameEditor),
        GetType(System.Drawing.Design.UITypeEditor))>
    <Category("General")>
    <Description("Default (root) folder for drawing symbols.")>
    <DisplayNameAttribute("Symbol Folder")>
    Public Property GenSymFolValue As String
        Set(ByVal VarPassed As String)
            VarGenSymFol = VarPassed
        End Set
        Get
            GenSymFolValue = VarGenSymFol
        End Get
    End Property
    <Editor(GetType(System.Windows.Forms.Design.FolderNameEditor),
    GetType(System.Drawing.Design.UITypeEditor))>
    <DisplayNameAttribute("Web Folder")>
    <Category("General")>
    <Description("Default folder for downloaded content such as slippy tile images.")>
    Public Property GenWebFolValue As String
        Set(ByVal VarPassed As String)
            VarGenWebFol = VarPassed
        End Set
        Get
            GenWebFolValue = VarGenWebFol
        End Get
    End Property
    <Description("Use azimuths instead of bearings in entry and reports.")>
    <DisplayNameAttribute("Use Azimuths")>
    <Category("General")>
    Public Property GenUseAziValue As Boolean
        Set(ByVal VarPassed As Boolean)
            VarGenUseAzi = VarPassed
        End Set
        Get
            GenUseAziValue = VarGenUseAzi
        End Get
    End Property
    <Description("Default block name for boreholes.")>
    <DisplayNameAttribute("Borehole Block")>
    <Category("Geotech")>
    Public Property GeoBorBlkValue As String
        Set(ByVal VarPassed As String)
            VarGeoBorBlk = VarPassed
        End Set
        Get
            GeoBorBlkValue = VarGeoBorBlk
        End Get
    End Property
    <Category("Geotech")>
    <Description("Default layer for new borehole inserts.")>
    <DisplayNameAttribute("Borehole Layer")>
    Public Property GeoBorLayValue As String
        Set(ByVal VarPassed As String)
            VarGeoBorLay = VarPassed
        End Set
        Get
            GeoBorLayValue = VarGeoBorLay
        End Get
    End Property
    ''' <summary>
    ''' As a Single, the grid converts typed text to a number and rejects text that does not parse,
    ''' but zero or negative scales are still accepted and stored.
    ''' </summary>
    <Category("Geotech")>
    <Description("Default scale for new borehole inserts.")>
    <DisplayNameAttribute("Borehole Scale")>
    Public Property GeoBorSclValue As Single
        Set(ByVal VarPassed As Single)
            VarGeoBorScl = VarPassed
        End Set
        Get
            GeoBorSclValue = VarGeoBorScl
        End Get
    End Property
    <DisplayNameAttribute("Borehole TagName")>
    <Category("Geotech")>
    <Description("Block tag name for borehole identifier.")>
    Public Property GeoBorTagValue As String
        Set(ByVal VarPassed As String)
            VarGeoBorTag = VarPassed
        End Set
        Get
            GeoBorTagValue = VarGeoBorTag
        End Get
    End Property
    ''' <summary>
    ''' Unlike the four General folder settings, this has no Editor attribute, so the grid offers
    ''' plain text entry for the path rather than a browse dialog.
    ''' </summary>
    <DisplayNameAttribute("Strata File Name")>
    <Category("Geotech")>
    <Description("Default strata definition path + file.")>
    Public Property GeoCstFilValue As String
        Set(ByVal VarPassed As String)
            VarGeoCstFil = VarPassed
        End Set
        Get
            GeoCstFilValue = VarGeoCstFil
        End Get
    End Property
    ''' <summary>
    ''' Report colour and font settings are free text with no format check, so the grid accepts and
    ''' stores any entry, whether or not it names a valid colour.
    ''' </summary>
    <DisplayNameAttribute("Background Color")>
    <Description("Background color for all html based reports.")>
    <Category("HtmlParms")>
    Public Property HtmBakColValue As String
        Set(ByVal VarPassed As String)
            VarHtmBakCol = VarPassed
        End Set
        Get
            HtmBakColValue = VarHtmBakCol
        End Get
    End Property
    <Description("Border color for all html based report tables.")>
    <DisplayNameAttribute("Border Color")>
    <Category("HtmlParms")>
    Public Property HtmBdrColValue As String
        Set(ByVal VarPassed As String)
            VarHtmBdrCol = VarPassed
        End Set
        Get
            HtmBdrColValue = VarHtmBdrCol
        End Get
    End Property
    <DisplayNameAttribute("Foreground Color")>
    <Description("Border color for all html based report text.")>
    <Category("HtmlParms")>
    Public Property HtmForColValue As String
        Set(ByVal VarPassed As String)
            VarHtmForCol = VarPassed
        End Set
        Get
            HtmForColValue = VarHtmForCol
        End Get
    End Property
    <DisplayNameAttribute("Font Name")>
    <Description("Font name for all html based report text.")>
    <Category("HtmlParms")>
    Public Property HtmFntNamValue As String
        Set(ByVal VarPassed As String)
            VarHtmFntNam = VarPassed
        End Set
        Get
            HtmFntNamValue = VarHtmFntNam
        End Get
    End Property
    ''' <summary>
    ''' Font size is kept as a string, so any unit or suffix typed with the number is stored
    ''' unchanged rather than parsed.
    ''' </summary>
    <Description("Font name for all html based report text.")>
    <DisplayNameAttribute("Font Name")>
    <Category("HtmlParms")>
    Public Property HtmFntSizValue As String
        Set(ByVal VarPassed As String)
            VarHtmFntSiz = VarPassed
        End Set
        Get
            HtmFntSizValue = VarHtmFntSiz
        End Get
    End Property
    ''' <summary>
    ''' In a VB string a backslash is not an escape character, so the \P marker mentioned in the
    ''' description stays as two literal characters in the stored template.
    ''' </summary>
    <Description("Template for area labels, use \P for new line.")>
    <Category("Labels")>
    <DisplayNameAttribute("Area Template")>
    Public Property LblAreTplValue As String
        Set(ByVal VarPassed As String)
            VarLblAreTpl = VarPassed
        End Set
        Get
            LblAreTplValue = VarLblAreTpl
        End Get
    End Property
    <Description("Template for top line of curve label.")>
    <Category("Labels")>
    <DisplayNameAttribute("Curve Top Line")>
    Public Property LblCrvTopValue As String
        Set(ByVal VarPassed As String)
            VarLblCrvTop = VarPassed
        End Set
        Get
            LblCrvTopValue = VarLblCrvTop
        End Get
    End Property
    <DisplayNameAttribute("Curve Bottom Line")>
    <Category("Labels")>
    <Description("Template for bottom line of curve label.")>
    Public Property LblCrvBotValue As String
        Set(ByVal VarPassed As String)
            VarLblCrvBot = VarPassed
        End Set
        Get
            LblCrvBotValue = VarLblCrvBot
        End Get
    End Property
    <Category("Labels")>
    <Description("Curved segments less than this length are labeled with tags instead of labels.")>
    <DisplayNameAttribute("Curve Minimum")>
    Public Property LblCrvMinValue As String
        Set(ByVal VarPassed As String)
            VarLblCrvMin = VarPassed
        End Set
        Get
            LblCrvMinValue = VarLblCrvMin
        End Get
    End Property
    ''' <summary>
    ''' The default of 1.0 named in the description is not assigned anywhere in this class; a new
    ''' instance holds Nothing here until a value is set.
    ''' </summary>
    <DisplayNameAttribute("Curve Spacing")>
    <Description("Controls the looseness of characters around curve labels (default = 1.0, smaller number equals tighter text).")>
    <Category("Labels")>
    Public Property LblCrvSpcValue As String
        Set(ByVal VarPassed As String)
            VarLblCrvSpc = VarPassed
        End Set
        Get
            LblCrvSpcValue = VarLblCrvSpc
        End Get
    End Property
    ''' <summary>
    ''' Only the block name is stored. The description ties it to the data folder held in
    ''' GenDatFolValue, but nothing here checks that the block file is present there.
    ''' </summary>
    <Description("Block definition to use for linear labels (must reside in the data folder).")>
    <DisplayNameAttribute("Linear Block")>
    <Category("Labels")>
    Public Property LblLinBlkValue As String
        Set(ByVal VarPassed As String)
            VarLblLinBlk = VarPassed
        End Set
        Get
            LblLinBlkValue = VarLblLinBlk
        End Get
    End Property
    <DisplayNameAttribute("Linear Visibility")>
    <Category("Labels")>
    <Description("Default block visibility parameter (dynamic block must be used).")>
    Public Property LblLinVisValue As String
        Set(ByVal VarPassed As String)
            VarLblLinVis = VarPassed
        End Set
        Get
            LblLinVisValue = VarLblLinVis
        End Get
    End Property
    <Category("Labels")>
    <DisplayNameAttribute("Linear Top Line")>
    <Description("Template for top line of linear label (like direction/distance).")>
    Public Property LblLinTopValue As String
        Set(ByVal VarPassed As String)
            VarLblLinTop = VarPassed
        End Set
        Get
            LblLinTopValue = VarLblLinTop
        End Get
    End Property
    <DisplayNameAttribute("Linear Bottom Line")>
    <Description("Template for bottom line of linear label (like direction/distance).")>
    <Category("Labels")>
    Public Property LblLinBotValue As String
        Set(ByVal VarPassed As String)
            VarLblLinBot = VarPassed
        End Set
        Get
            LblLinBotValue = VarLblLinBot
        End Get
    End Property
    <DisplayNameAttribute("Linear Minimum")>
    <Description("Straight segments less than this length are labeled with tags instead of labels.")>
    <Category("Labels")>
    Public Property LblLinMinValue As String
        Set(ByVal VarPassed As String)
            VarLblLinMin = VarPassed
        End Set
        Get
            LblLinMinValue = VarLblLinMin
        End Get
    End Property
    <DisplayNameAttribute("Leader Coord")>
    <Description("Template for coordinate leader labels, use \P for new line.")>
    <Category("Labels")>
    Public Property LblLeaCrdValue As String
        Set(ByVal VarPassed As String)
            VarLblLeaCrd = VarPassed
        End Set
        Get
            LblLeaCrdValue = VarLblLeaCrd
        End Get
    End Property
    <Description("Template for leader labels on curve segments, use \P for new line.")>
    <Category("Labels")>
    <DisplayNameAttribute("Leader Curve")>
    Public Property LblLeaCrvValue As String
        Set(ByVal VarPassed As String)
            VarLblLeaCrv = VarPassed
        End Set
        Get
            LblLeaCrvValue = VarLblLeaCrv
        End Get
    End Property
    <Description("Template for leader labels on linear segments, use \P for new line.")>
    <Category("Labels")>
    <DisplayNameAttribute("Leader Linear")>
    Public Property LblLeaLinValue As String
        Set(ByVal VarPassed As String)
            VarLblLeaLin = VarPassed
        End Set
        Get
            LblLeaLinValue = VarLblLeaLin
        End Get
    End Property
    <DisplayNameAttribute("Slope Template")>
    <Description("Default template for slope labels.")>
    <Category("Labels")>
    Public Property LblSlpTplValue As String
        Set(ByVal VarPassed As String)
            VarLblSlpTpl = VarPassed
        End Set
        Get
            LblSlpTplValue = VarLblSlpTpl
        End Get
    End Property
    ''' <summary>
    ''' This shares its DisplayName with the TextSize Update setting under Points; the grid tells
    ''' the two apart only by their Labels and Points categories.
    ''' </summary>
    <Category("Labels")>
    <Description("Resize existing labels when the TextSize variable changes.")>
    <DisplayNameAttribute("TextSize Update")>
    Public Property LblSizUpdValue As Boolean
        Set(ByVal VarPassed As Boolean)
            VarLblSizUpd = VarPassed
        End Set
        Get
            LblSizUpdValue = VarLblSizUpd
        End Get
    End Property
    <Description("Orient labels to text readability (toward east) to avoid upside down labels.")>
    <DisplayNameAttribute("Text Orientation")>
    <Category("Labels")>
    Public Property LblTxtOriValue As Boolean
        Set(ByVal VarPassed As Boolean)
            VarLblTxtOri = VarPassed
        End Set
        Get
            LblTxtOriValue = VarLblTxtOri
        End Get
    End Property
    <Category("Parcels")>
    <Description("Included extended parcel information in reports.")>
    <DisplayNameAttribute("Include Extended")>
    Public Property ParIncExtValue As Boolean
        Set(ByVal VarPassed As Boolean)
            VarParIncExt = VarPassed
        End Set
        Get
            ParIncExtValue = VarParIncExt
        End Get
    End Property
    ''' <summary>
    ''' The comma-separated list is stored whole; splitting on commas and any trimming of spaces
    ''' around tags are left to whatever reads the value.
    ''' </summary>
    <Category("Points")>
    <Description("Attribute tags qualifying as point names (separate with commas).")>
    <DisplayNameAttribute("Attribute Name Tags")>
    Public Property PntAttNamValue As String
        Set(ByVal VarPassed As String)
            VarPntAttNam = VarPassed
        End Set
        Get
            PntAttNamValue = VarPntAttNam
        End Get
    End Property
    <DisplayNameAttribute("Attribute Desc Tags")>
    <Category("Points")>
    <Description("Attribute tags qualifying as point descriptions (separate with commas).")>
    Public Property PntAttDesValue As String
        Set(ByVal VarPassed As String)
            VarPntAttDes = VarPassed
        End Set
        Get
            PntAttDesValue = VarPntAttDes
        End Get
    End Property
    <Description("Attribute tags qualifying as point elevations (separate with commas).")>
    <DisplayNameAttribute("Attribute Elev Tags")>
    <Category("Points")>
    Public Property PntAttElvValue As String
        Set(ByVal VarPassed As String)
            VarPntAttElv = VarPassed
        End Set
        Get
            PntAttElvValue = VarPntAttElv
        End Get
    End Property
    ''' <summary>
    ''' As an Integer, the grid refuses non-numeric text, but any whole number, including 0 or a
    ''' negative one, is stored.
    ''' </summary>
    <Description("The number of decimal place rounding for point coordinates to be considered equal.")>
    <Category("Points")>
    <DisplayNameAttribute("Decimal Tolerance")>
    Public Property PntDecTolValue As Integer
        Set(ByVal VarPassed As Integer)
            VarPntDecTol = VarPassed
        End Set
        Get
            PntDecTolValue = VarPntDecTol
        End Get
    End Property
    <Category("Points")>
    <DisplayNameAttribute("Description Prompts")>
    <Description("Prompt for descriptions when creating points (command line tools).")>
    Public Property PntPmtDesValue As Boolean
        Set(ByVal VarPassed As Boolean)
            VarPntPmtDes = VarPassed
        End Set
        Get
            PntPmtDesValue = VarPntPmtDes
        End Get
    End Property
    <DisplayNameAttribute("Elevation Prompts")>
    <Description("Prompt for elevations when creating points (command line tools).")>
    <Category("Points")>
    Public Property PntPmtElvValue As Boolean
        Set(ByVal VarPassed As Boolean)
            VarPntPmtElv = VarPassed
        End Set
        Get
            PntPmtElvValue = VarPntPmtElv
        End Get
    End Property
    ''' <summary>
    ''' PntSymCls turns this into a drop-down of point block names. Because that converter marks its
    ''' list exclusive, the grid lets the user pick only a listed name, while code can still assign
    ''' any string directly.
    ''' </summary>
    <Category("Points")>
    <DisplayNameAttribute("Point Symbol")>
    <TypeConverterAttribute(GetType(PntSymCls))>
    <Description("Select the default point block for future placement.")>
    Public Property PntSymNamValue As String
        Set(ByVal VarPassed As String)
            VarPntSymNam = VarPassed
        End Set
        Get
            PntSymNamValue = VarPntSymNam
        End Get
    End Property
    <Category("Points")>
    <Description("Resize existing points when the TextSize variable changes.")>
    <DisplayNameAttribute("TextSize Update")>
    Public Property PntSizUpdValue As Boolean
        Set(ByVal VarPassed As Boolean)
            VarPntSizUpd = VarPassed
        End Set
        Get
            PntSizUpdValue = VarPntSizUpd
        End Get
    End Property

    <Category("Points")>
    <Description("Default format for point file operations such as read.")>
    <DisplayNameAttribute("Text File Format")>
    Public Property PntTxtFmtValue As String
        Set(ByVal VarPassed As String)
            VarPntTxtFmt = VarPassed
        End Set
        Get
            PntTxtFmtValue = VarPntTxtFmt
        End Get
    End Property
    <Category("Surface")>
    <DisplayNameAttribute("Contour Color (Major)")>
    <Description("Default color number (1-254) for major contours or major contour layers created.")>
    Public Property SurColMajValue As Integer
        Set(ByVal VarPassed As Integer)
            VarSurColMaj = VarPassed
        End Set
        Get
            SurColMajValue = VarSurColMaj
        End Get
    End Property
    <Category("Surface")>
    <Description("Default color number (1-254) for minor contours or minor contour layers created.")>
    <DisplayNameAttribute("Contour Color (Minor)")>
    Public Property SurColMinValue As Integer
        Set(ByVal VarPassed As Integer)
            VarSurColMin = VarPassed
        End Set
        Get
            SurColMinValue = VarSurColMin
        End Get
    End Property
    ''' <summary>
    ''' The surface drawing flags are independent, with no rule tying them together here, so any mix
    ''' of bounding corners, TIN triangles and contours can be switched on at once.
    ''' </summary>
    <Description("When generating surfaces (stored in drawing), generate bounding corner geometry.")>
    <Category("Surface")>
    <DisplayNameAttribute("Draw Bounding Corners")>
    Public Property SurDrwBndValue As Boolean
        Set(ByVal VarPassed As Boolean)
            VarSurDrwBnd = VarPassed
        End Set
        Get
            SurDrwBndValue = VarSurDrwBnd
        End Get
    End Property
    <Description("When generating surfaces (stored in drawing), generate tin triangles geometry.")>
    <Category("Surface")>
    <DisplayNameAttribute("Draw TIN Geometry")>
    Public Property SurDrwTinValue As Boolean
        Set(ByVal VarPassed As Boolean)
            VarSurDrwTin = VarPassed
        End Set
        Get
            SurDrwTinValue = VarSurDrwTin
        End Get
    End Property
    ''' <summary>
    ''' Holds only a count; nothing here ties it to SurDrwTinValue, so it keeps its value whether or
    ''' not TIN drawing is switched on.
    ''' </summary>
    <DisplayNameAttribute("Draw SubDMesh Maximum")>
    <Category("Surface")>
    <Description("When generating surfaces (stored in drawing), the maximum number of triangles for SubDMesh.")>
    Public Property SurDrwMaxValue As Integer
        Set(ByVal VarPassed As Integer)
            VarSurDrwMax = VarPassed
        End Set
        Get
            SurDrwMaxValue = VarSurDrwMax
        End Get
    End Property
    <Description("When generating surfaces (stored in drawing), generate contour geometry.")>
    <Category("Surface")>
    <DisplayNameAttribute("Draw TIN Contours")>
    Public Property SurDrwConValue As Boolean
        Set(ByVal VarPassed As Boolean)
            VarSurDrwCon = VarPassed
        End Set
        Get
            SurDrwConValue = VarSurDrwCon
        End Get
    End Property
    ''' <summary>
    ''' The description ties major contours to five times this interval, but this class stores only
    ''' the minor value and derives no major interval from it.
    ''' </summary>
    <DisplayNameAttribute("Draw Contour Interval")>
    <Description("When generating contours, the minor interval to use (major = 5x).")>
    <Category("Surface")>
    Public Property SurDrwIntValue As Single
        Set(ByVal VarPassed As Single)
            VarSurDrwInt = VarPassed
        End Set
        Get
            SurDrwIntValue = VarSurDrwInt
        End Get
    End Property

    ''' <summary>
    ''' In .NET custom numeric formats a bare apostrophe opens a quoted literal, which is why the
    ''' foot mark is escaped. With 0.0\' the value 12.34 formats as 12.3 followed by a foot mark. In
    ''' the VB description string the backslash is stored literally.
    ''' </summary>
    <Category("Surface")>
    <Description("Format string for spot elevations (foot mark must be escaped, use example 0.0\' for feet at one decimal place.")>
    <DisplayNameAttribute("Spot Elevation Format")>
    Public Property SurSptFmtValue As String
        Set(ByVal VarPassed As String)
            VarSurSptFmt = VarPassed
        End Set
        Get
            SurSptFmtValue = VarSurSptFmt
        End Get
    End Property
End Class


''' <summary>
''' Supplies the drop-down for the point symbol property. It derives from StringConverter, which
''' already passes strings to and from the grid's text unchanged, and adds a fixed-choice list on
''' top.
''' </summary>
Public Class PntSymCls : Inherits StringConverter
    ''' <summary>
    ''' Each call rescans the folder, so files added to or removed from disk show up the next time
    ''' the grid asks for the list.
    ''' </summary>
    Public Overloads Overrides Function GetStandardValues(ByVal context As ITypeDescriptorContext) As StandardValuesCollection
        Dim SymFolFilArr() As String
        ' The folder comes from MapDefault.GenPntFol, not from the GenPntFolValue of the instance
        ' in the grid, so an unsaved edit to Point Folder does not change this list. A null, empty
        ' or missing folder gives an empty list. Only the top folder is searched, and names come
        ' in whatever order the file system returns. With a three-letter extension pattern, .NET
        ' also matches longer extensions that begin with .dwg.
        SymFolFilArr = If(Directory.Exists(MapDefault.GenPntFol), Directory.GetFiles(MapDefault.GenPntFol, "*.dwg"), New String() {})
        ' An empty array gives a loop of 0 To -1, which runs no passes and leaves an empty list.
        For x As Integer = 0 To SymFolFilArr.Length - 1
            ' Overwrites each full path in place with its bare name. Only the last extension is
            ' removed, so Pts\Circle.dwg gives Circle and Pts\Lot.A.dwg gives Lot.A.
            SymFolFilArr(x) = Path.GetFileNameWithoutExtension(SymFolFilArr(x))
        Next
        ' The names become the grid's choices, and the one picked is what PntSymNamValue stores,
        ' without folder or extension.
        Return New StandardValuesCollection(SymFolFilArr)
    End Function
    ''' <summary>
    ''' Returning True makes the grid show a drop-down button for the property instead of plain text
    ''' entry.
    ''' </summary>
    Public Overloads Overrides Function GetStandardValuesSupported(ByVal context As ITypeDescriptorContext) As Boolean
        Return True
    End Function
    ''' <summary>
    ''' Returning True makes the list the only allowed values, so the text box is not editable. With
    ''' no matching files the list is empty, and the user cannot choose a symbol through the grid at
    ''' all.
    ''' </summary>
    Public Overloads Overrides Function GetStandardValuesExclusive(ByVal context As ITypeDescriptorContext) As Boolean
        Return True
    End Function
End Class
