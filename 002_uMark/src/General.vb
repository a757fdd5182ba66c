' Shared helpers and process-wide state for reading image metadata and loading interface text.
' GetEXIFValue and GetIPTCValue open a .jpg or .jpeg file, decode its first frame with WPF and run
' one BitmapMetadata query. EXIF results pass through FormatTagRational when they are packed
' rationals, and both methods use GetDateFormatFromMacro and the LangCulture field for date tags.
' GetExifValueFromCode turns a numeric code into a label by looking up the tag ID in ExifTags, so
' InitializeExifTags must run before it. ReadLanguage fills Lang and Phrases, CaptureMetadata
' walks nested metadata blocks into AllMetadataItems, which must already exist, and DoEvents lets
' the dispatcher run queued work before it returns.
Imports System.Windows, System.IO, System.Windows.Controls, System.Windows.Media, System.Windows.Documents, System.Windows.Input
Imports System.Text, System.Globalization, System.ComponentModel
Imports System.Xml, System.Threading
Imports System.Windows.Shell, System.Security.Permissions
Imports System.Windows.Threading
Imports Bitmap = System.Drawing.Bitmap, Rectangle = System.Windows.Shapes.Rectangle
Imports Point = System.Windows.Point, Size = System.Windows.Size
Imports Color = System.Windows.Media.Color, ColorConverter = System.Windows.Media.ColorConverter
Imports FontFamily = System.Windows.Media.FontFamily, Image = System.Windows.Controls.Image
Imports System.Windows.Media.Imaging, System.Windows.Data
Imports Brushes = System.Windows.Media.Brushes

''' <summary>
''' A VB Module, so every member is shared and can be reached without qualification from the rest of
''' the program; the fields below are process-wide state that several of these methods read and
''' write.
''' </summary>
Module General

    Public SettingsWindowLeft, SettingsWindowTop As Integer
    ''' <summary>
    ''' Built by the first DoEvents call and reused by every later one. Typed as Delegate so that no
    ''' WPF type sits in a field of this module.
    ''' </summary>
    Private exitFrameCallback As [Delegate]
    Public PreviewImage As String
    ''' <summary>
    ''' Two-letter language code set by ReadLanguage. GetLangCultureFromLang maps it to a culture
    ''' name, and it also names the Languages subfolder the phrases are loaded from.
    ''' </summary>
    Public Lang As String
    ''' <summary>
    ''' Stays Nothing until InitializeExifTags runs. GetExifValueFromCode reads it and throws if it
    ''' is still Nothing or lacks the requested ID.
    ''' </summary>
    Public ExifTags As Dictionary(Of Integer, String)
    ''' <summary>
    ''' Maps a phrase id to its trimmed text. ReadLanguage replaces it with a new table on every
    ''' call that gets past the registry read.
    ''' </summary>
    Public Phrases As Hashtable
    ''' <summary>
    ''' Culture name passed to CultureInfo.GetCultureInfo when GetEXIFValue and GetIPTCValue format
    ''' dates. Neither ReadLanguage nor GetLangCultureFromLang writes it, so it must be assigned
    ''' separately.
    ''' </summary>
    Public LangCulture As String
    ''' <summary>
    ''' CaptureMetadata appends to this list but never creates or clears it, so the list keeps
    ''' growing across calls until it is replaced or cleared.
    ''' </summary>
    Public AllMetadataItems As List(Of RawMetadataItem)

    ''' <summary>
    ''' Runs a nested dispatcher loop on the calling thread's dispatcher until the queue has drained
    ''' down to Background priority, so pending input, layout and render work is processed before
    ''' this call returns.
    ''' </summary>
    Public Sub DoEvents()
        Dim frame As New DispatcherFrame()
        ' The callback is created once and kept in exitFrameCallback. It receives the frame as its
        ' argument, so one delegate serves every call, each with its own frame.
        If exitFrameCallback Is Nothing Then exitFrameCallback = New DispatcherOperationCallback(AddressOf ExitFrame)
        ' Queued at Background priority, which is lower than input, layout and render, so
        ' ExitFrame runs only after work already queued at those higher priorities has been
        ' handled.
        Dim exitOperation As DispatcherOperation = Dispatcher.CurrentDispatcher.BeginInvoke(DispatcherPriority.Background, exitFrameCallback, frame)
        ' PushFrame blocks here and processes dispatcher work until ExitFrame sets Continue to
        ' False on this frame.
        Dispatcher.PushFrame(frame)
        ' If PushFrame returned before the queued operation ran, the operation is aborted so it
        ' cannot run later against a frame that is no longer pushed.
        If exitOperation.Status <> DispatcherOperationStatus.Completed Then
            exitOperation.Abort()
        End If
    End Sub

    ''' <summary>
    ''' Dispatcher callback that ends the frame DoEvents pushed. State must be a DispatcherFrame:
    ''' any other object makes TryCast give Nothing, and the assignment then throws
    ''' NullReferenceException. The return value is ignored, so Nothing is returned.
    ''' </summary>
    Public Function ExitFrame(ByVal state As Object) As Object
        TryCast(state, DispatcherFrame).Continue = False
        Return Nothing
    End Function

    ''' <summary>
    ''' Maps the two-letter code in Lang to a culture name, e.g. "pt" gives "pt-PT". Any other code,
    ''' and a Lang of Nothing, gives an empty string. The function has no As clause, so it returns
    ''' an Object holding that string. Its local LangCulture shadows the module field, so the field
    ''' is left untouched and a caller must assign the result itself.
    ''' </summary>
    Public Function GetLangCultureFromLang()

        Dim LangCulture = ""
        If Lang = "en" Then
            LangCulture = "en-US"
        ElseIf Lang = "nl" Then
            LangCulture = "nl-NL"
        ElseIf Lang = "fr" Then
            LangCulture = "fr-FR"
        ElseIf Lang = "de" Then
            LangCulture = "de-DE"
        ElseIf Lang = "it" Then
            LangCulture = "it-IT"
        ElseIf Lang = "pt" Then
            LangCulture = "pt-PT"
        ElseIf Lang = "sp" Then
            ' The code "sp", not the ISO code "es", selects Spanish.
            LangCulture = "es-ES"
        ElseIf Lang = "tr" Then
            LangCulture = "tr-TR"
        End If

        Return LangCulture

    End Function

    ''' <summary>
    ''' Builds the table from tag ID to tag name that GetExifValueFromCode reads. Each call replaces
    ''' ExifTags with a new dictionary, so calling it again is harmless. Add throws on a repeated
    ''' key, so any new entry must use an ID that is not already in the list.
    ''' </summary>
    Sub InitializeExifTags()

        ExifTags = New Dictionary(Of Integer, String)
        ' Several names sit under more than one ID, such as ImageWidth at &H100 and &HBC80,
        ' JPEGTables at &H15B and &H1B5, and Contrast at &HA408 and &HFE54. GetExifValueFromCode
        ' branches on the name, so all IDs that share a name also share one decoding.
        With ExifTags
            .Add(&H1, "InteropIndex")
            .Add(&H2, "InteropVersion")
            .Add(&HB, "ProcessingSoftware")
            .Add(&HFE, "SubfileType")
            .Add(&HFF, "OldSubfileType")
            .Add(&H100, "ImageWidth")
            .Add(&H101, "ImageHeight")
            .Add(&H102, "BitsPerSample")
            .Add(&H103, "Compression")
            .Add(&H106, "PhotometricInterpretation")
            .Add(&H107, "Thresholding")
            .Add(&H108, "CellWidth")
            .Add(&H109, "CellLength")
            .Add(&H10A, "FillOrder")
            .Add(&H10D, "DocumentName")
            .Add(&H10E, "ImageDescription")
            .Add(&H10F, "Make")
            .Add(&H110, "Model")
            .Add(&H111, "StripOffsets")
            .Add(&H112, "Orientation")
            .Add(&H115, "SamplesPerPixel")
            .Add(&H116, "RowsPerStrip")
            .Add(&H117, "StripByteCounts")
            .Add(&H118, "MinSampleValue")
            .Add(&H119, "MaxSampleValue")
            .Add(&H11A, "XResolution")
            .Add(&H11B, "YResolution")
            .Add(&H11C, "PlanarConfiguration")
            .Add(&H11D, "PageName")
            .Add(&H11E, "XPosition")
            .Add(&H11F, "YPosition")
            .Add(&H120, "FreeOffsets")
            .Add(&H121, "FreeByteCounts")
            .Add(&H122, "GrayResponseUnit")
            .Add(&H123, "GrayResponseCurve")
            .Add(&H124, "T4Options")
            .Add(&H125, "T6Options")
            .Add(&H128, "ResolutionUnit")
            .Add(&H129, "PageNumber")
            .Add(&H12C, "ColorResponseUnit")
            .Add(&H12D, "TransferFunction")
            .Add(&H131, "Software")
            ' &H132 is 306, one of the IDs that GetEXIFValue treats as a date and reformats with a
            ' date macro.
            .Add(&H132, "ModifyDate")
            .Add(&H13B, "Artist")
            .Add(&H13C, "HostComputer")
            .Add(&H13D, "Predictor")
            .Add(&H13E, "WhitePoint")
            .Add(&H13F, "PrimaryChromaticities")
            .Add(&H140, "ColorMap")
            .Add(&H141, "HalftoneHints")
            .Add(&H142, "TileWidth")
            .Add(&H143, "TileLength")
            .Add(&H144, "TileOffsets")
            .Add(&H145, "TileByteCounts")
            .Add(&H146, "BadFaxLines")
            .Add(&H147, "CleanFaxData")
            .Add(&H148, "ConsecutiveBadFaxLines")
            .Add(&H14A, "SubIFD")
            .Add(&H14C, "InkSet")
            .Add(&H14D, "InkNames")
            .Add(&H14E, "NumberofInks")
            .Add(&H150, "DotRange")
            .Add(&H151, "TargetPrinter")
            .Add(&H152, "ExtraSamples")
            .Add(&H153, "SampleFormat")
            .Add(&H154, "SMinSampleValue")
            .Add(&H155, "SMaxSampleValue")
            .Add(&H156, "TransferRange")
            .Add(&H157, "ClipPath")
            .Add(&H158, "XClipPathUnits")
            .Add(&H159, "YClipPathUnits")
            .Add(&H15A, "Indexed")
            .Add(&H15B, "JPEGTables")
            .Add(&H15F, "OPIProxy")
            .Add(&H190, "GlobalParametersIFD")
            .Add(&H191, "ProfileType")
            .Add(&H192, "FaxProfile")
            .Add(&H193, "CodingMethods")
            .Add(&H194, "VersionYear")
            .Add(&H195, "ModeNumber")
            .Add(&H1B1, "Decode")
            .Add(&H1B2, "DefaultImageColor")
            .Add(&H1B3, "T82Options")
            .Add(&H1B5, "JPEGTables")
            .Add(&H200, "JPEGProc")
            .Add(&H201, "ThumbnailOffset")
            .Add(&H202, "ThumbnailLength")
            .Add(&H203, "JPEGRestartInterval")
            .Add(&H205, "JPEGLosslessPredictors")
            .Add(&H206, "JPEGPointTransforms")
            .Add(&H207, "JPEGQTables")
            .Add(&H208, "JPEGDCTables")
            .Add(&H209, "JPEGACTables")
            .Add(&H211, "YCbCrCoefficients")
            .Add(&H212, "YCbCrSubSampling")
            .Add(&H213, "YCbCrPositioning")
            .Add(&H214, "ReferenceBlackWhite")
            .Add(&H22F, "StripRowCounts")
            .Add(&H2BC, "ApplicationNotes")
            ' &H3E7 is 999, the highest ID here below the 1000 threshold in GetEXIFValue. IDs
            ' under that threshold are queried at the ifd level first. From &H1000 (4096) on, the
            ' subifd query is tried first.
            .Add(&H3E7, "USPTOMiscellaneous")
            .Add(&H1000, "RelatedImageFileFormat")
            .Add(&H1001, "RelatedImageWidth")
            .Add(&H1002, "RelatedImageHeight")
            .Add(&H4746, "Rating")
            .Add(&H4747, "XP_DIP_XML")
            .Add(&H4748, "StitchInfo")
            .Add(&H4749, "RatingPercent")
            .Add(&H800D, "ImageID")
            .Add(&H80A3, "WangTag1")
            .Add(&H80A4, "WangAnnotation")
            .Add(&H80A5, "WangTag3")
            .Add(&H80A6, "WangTag4")
            .Add(&H80E3, "Matteing")
            .Add(&H80E4, "DataType")
            .Add(&H80E5, "ImageDepth")
            .Add(&H80E6, "TileDepth")
            .Add(&H827D, "Model2")
            .Add(&H828D, "CFARepeatPatternDim")
            .Add(&H828E, "CFAPattern2")
            .Add(&H828F, "BatteryLevel")
            .Add(&H8290, "KodakIFD")
            .Add(&H8298, "Copyright")
            ' &H829A is 33434. GetEXIFValue writes this tag's rational as a fraction rather than a
            ' decimal, and it does the same for &H9201 (37377).
            .Add(&H829A, "ExposureTime")
            .Add(&H829D, "FNumber")
            .Add(&H82A5, "MDFileTag")
            .Add(&H82A6, "MDScalePixel")
            .Add(&H82A7, "MDColorTable")
            .Add(&H82A8, "MDLabName")
            .Add(&H82A9, "MDSampleInfo")
            ' &H82AA is 33450, which is also in GetEXIFValue's list of date IDs.
            .Add(&H82AA, "MDPrepDate")
            .Add(&H82AB, "MDPrepTime")
            .Add(&H82AC, "MDFileUnits")
            .Add(&H830E, "PixelScale")
            .Add(&H8335, "AdventScale")
            .Add(&H8336, "AdventRevision")
            .Add(&H835C, "UIC1Tag")
            .Add(&H835D, "UIC2Tag")
            .Add(&H835E, "UIC3Tag")
            .Add(&H835F, "UIC4Tag")
            .Add(&H83BB, "IPTC-NAA")
            .Add(&H847E, "IntergraphPacketData")
            .Add(&H847F, "IntergraphFlagRegisters")
            .Add(&H8480, "IntergraphMatrix")
            .Add(&H8481, "INGRReserved")
            .Add(&H8482, "ModelTiePoint")
            .Add(&H84E0, "Site")
            .Add(&H84E1, "ColorSequence")
            .Add(&H84E2, "IT8Header")
            .Add(&H84E3, "RasterPadding")
            .Add(&H84E4, "BitsPerRunLength")
            .Add(&H84E5, "BitsPerExtendedRunLength")
            .Add(&H84E6, "ColorTable")
            .Add(&H84E7, "ImageColorIndicator")
            .Add(&H84E8, "BackgroundColorIndicator")
            .Add(&H84E9, "ImageColorValue")
            .Add(&H84EA, "BackgroundColorValue")
            .Add(&H84EB, "PixelIntensityRange")
            .Add(&H84EC, "TransparencyIndicator")
            .Add(&H84ED, "ColorCharacterization")
            .Add(&H84EE, "HCUsage")
            .Add(&H84EF, "TrapIndicator")
            .Add(&H84F0, "CMYKEquivalent")
            .Add(&H8546, "SEMInfo")
            .Add(&H8568, "AFCP_IPTC")
            .Add(&H85B8, "PixelMagicJBIGOptions")
            .Add(&H85D8, "ModelTransform")
            .Add(&H8602, "WB_GRGBLevels")
            .Add(&H8606, "LeafData")
            .Add(&H8649, "PhotoshopSettings")
            .Add(&H8769, "ExifOffset")
            .Add(&H8773, "ICC_Profile")
            .Add(&H877F, "TIFF_FXExtensions")
            .Add(&H8780, "MultiProfiles")
            .Add(&H8781, "SharedData")
            .Add(&H8782, "T88Options")
            .Add(&H87AC, "ImageLayer")
            .Add(&H87AF, "GeoTiffDirectory")
            .Add(&H87B0, "GeoTiffDoubleParams")
            .Add(&H87B1, "GeoTiffAsciiParams")
            .Add(&H8822, "ExposureProgram")
            .Add(&H8824, "SpectralSensitivity")
            .Add(&H8825, "GPSInfo")
            .Add(&H8827, "ISO")
            .Add(&H8828, "Opto-ElectricConvFactor")
            .Add(&H8829, "Interlace")
            .Add(&H882A, "TimeZoneOffset")
            .Add(&H882B, "SelfTimerMode")
            .Add(&H8830, "SensitivityType")
            .Add(&H8831, "StandardOutputSensitivity")
            .Add(&H8832, "RecommendedExposureIndex")
            .Add(&H8833, "ISOSpeed")
            .Add(&H8834, "ISOSpeedLatitudeyyy")
            .Add(&H8835, "ISOSpeedLatitudezzz")
            .Add(&H885C, "FaxRecvParams")
            .Add(&H885D, "FaxSubAddress")
            .Add(&H885E, "FaxRecvTime")
            .Add(&H888A, "LeafSubIFD")
            .Add(&H9000, "ExifVersion")
            ' &H9003 (36867) and &H9004 (36868) are date IDs in GetEXIFValue. Both lie above 1000,
            ' so they are looked up under subifd first.
            .Add(&H9003, "DateTimeOriginal")
            .Add(&H9004, "CreateDate")
            .Add(&H9101, "ComponentsConfiguration")
            .Add(&H9102, "CompressedBitsPerPixel")
            .Add(&H9201, "ShutterSpeedValue")
            .Add(&H9202, "ApertureValue")
            .Add(&H9203, "BrightnessValue")
            .Add(&H9204, "ExposureCompensation")
            .Add(&H9205, "MaxApertureValue")
            .Add(&H9206, "SubjectDistance")
            .Add(&H9207, "MeteringMode")
            .Add(&H9208, "LightSource")
            .Add(&H9209, "Flash")
            .Add(&H920A, "FocalLength")
            .Add(&H920B, "FlashEnergy")
            .Add(&H920C, "SpatialFrequencyResponse")
            .Add(&H920D, "Noise")
            .Add(&H920E, "FocalPlaneXResolution")
            .Add(&H920F, "FocalPlaneYResolution")
            .Add(&H9210, "FocalPlaneResolutionUnit")
            .Add(&H9211, "ImageNumber")
            .Add(&H9212, "SecurityClassification")
            .Add(&H9213, "ImageHistory")
            .Add(&H9214, "SubjectArea")
            .Add(&H9215, "ExposureIndex")
            .Add(&H9216, "TIFF-EPStandardID")
            .Add(&H9217, "SensingMethod")
            .Add(&H923A, "CIP3DataFile")
            .Add(&H923B, "CIP3Sheet")
            .Add(&H923C, "CIP3Side")
            .Add(&H923F, "StoNits")
            .Add(&H927C, "MakerNoteCanon")
            .Add(&H9286, "UserComment")
            .Add(&H9290, "SubSecTime")
            .Add(&H9291, "SubSecTimeOriginal")
            .Add(&H9292, "SubSecTimeDigitized")
            .Add(&H932F, "MSDocumentText")
            .Add(&H9330, "MSPropertySetStorage")
            .Add(&H9331, "MSDocumentTextPosition")
            .Add(&H935C, "ImageSourceData")
            .Add(&H9C9B, "XPTitle")
            .Add(&H9C9C, "XPComment")
            .Add(&H9C9D, "XPAuthor")
            .Add(&H9C9E, "XPKeywords")
            .Add(&H9C9F, "XPSubject")
            .Add(&HA000, "FlashpixVersion")
            .Add(&HA001, "ColorSpace")
            .Add(&HA002, "ExifImageWidth")
            .Add(&HA003, "ExifImageHeight")
            .Add(&HA004, "RelatedSoundFile")
            .Add(&HA005, "InteropOffset")
            .Add(&HA20B, "FlashEnergy")
            .Add(&HA20C, "SpatialFrequencyResponse")
            .Add(&HA20D, "Noise")
            .Add(&HA20E, "FocalPlaneXResolution")
            .Add(&HA20F, "FocalPlaneYResolution")
            .Add(&HA210, "FocalPlaneResolutionUnit")
            .Add(&HA211, "ImageNumber")
            .Add(&HA212, "SecurityClassification")
            .Add(&HA213, "ImageHistory")
            .Add(&HA214, "SubjectLocation")
            .Add(&HA215, "ExposureIndex")
            .Add(&HA216, "TIFF-EPStandardID")
            .Add(&HA217, "SensingMethod")
            .Add(&HA300, "FileSource")
            .Add(&HA301, "SceneType")
            .Add(&HA302, "CFAPattern")
            .Add(&HA401, "CustomRendered")
            .Add(&HA402, "ExposureMode")
            .Add(&HA403, "WhiteBalance")
            .Add(&HA404, "DigitalZoomRatio")
            .Add(&HA405, "FocalLengthIn35mmFormat")
            .Add(&HA406, "SceneCaptureType")
            .Add(&HA407, "GainControl")
            .Add(&HA408, "Contrast")
            .Add(&HA409, "Saturation")
            .Add(&HA40A, "Sharpness")
            .Add(&HA40B, "DeviceSettingDescription")
            .Add(&HA40C, "SubjectDistanceRange")
            .Add(&HA420, "ImageUniqueID")
            .Add(&HA430, "OwnerName")
            .Add(&HA431, "SerialNumber")
            .Add(&HA432, "LensInfo")
            .Add(&HA433, "LensMake")
            .Add(&HA434, "LensModel")
            .Add(&HA435, "LensSerialNumber")
            .Add(&HA480, "GDALMetadata")
            .Add(&HA481, "GDALNoData")
            .Add(&HA500, "Gamma")
            .Add(&HAFC0, "ExpandSoftware")
            .Add(&HAFC1, "ExpandLens")
            .Add(&HAFC2, "ExpandFilm")
            .Add(&HAFC3, "ExpandFilterLens")
            .Add(&HAFC4, "ExpandScanner")
            .Add(&HAFC5, "ExpandFlashLamp")
            .Add(&HBC01, "PixelFormat")
            .Add(&HBC02, "Transformation")
            .Add(&HBC03, "Uncompressed")
            .Add(&HBC04, "ImageType")
            .Add(&HBC80, "ImageWidth")
            .Add(&HBC81, "ImageHeight")
            .Add(&HBC82, "WidthResolution")
            .Add(&HBC83, "HeightResolution")
            .Add(&HBCC0, "ImageOffset")
            .Add(&HBCC1, "ImageByteCount")
            .Add(&HBCC2, "AlphaOffset")
            .Add(&HBCC3, "AlphaByteCount")
            .Add(&HBCC4, "ImageDataDiscard")
            .Add(&HBCC5, "AlphaDataDiscard")
            .Add(&HC427, "OceScanjobDesc")
            .Add(&HC428, "OceApplicationSelector")
            .Add(&HC429, "OceIDNumber")
            .Add(&HC42A, "OceImageLogic")
            .Add(&HC44F, "Annotations")
            .Add(&HC4A5, "PrintIM")
            .Add(&HC580, "USPTOOriginalContentType")
            .Add(&HC612, "DNGVersion")
            .Add(&HC613, "DNGBackwardVersion")
            .Add(&HC614, "UniqueCameraModel")
            .Add(&HC615, "LocalizedCameraModel")
            .Add(&HC616, "CFAPlaneColor")
            .Add(&HC617, "CFALayout")
            .Add(&HC618, "LinearizationTable")
            .Add(&HC619, "BlackLevelRepeatDim")
            .Add(&HC61A, "BlackLevel")
            .Add(&HC61B, "BlackLevelDeltaH")
            .Add(&HC61C, "BlackLevelDeltaV")
            .Add(&HC61D, "WhiteLevel")
            .Add(&HC61E, "DefaultScale")
            .Add(&HC61F, "DefaultCropOrigin")
            .Add(&HC620, "DefaultCropSize")
            .Add(&HC621, "ColorMatrix1")
            .Add(&HC622, "ColorMatrix2")
            .Add(&HC623, "CameraCalibration1")
            .Add(&HC624, "CameraCalibration2")
            .Add(&HC625, "ReductionMatrix1")
            .Add(&HC626, "ReductionMatrix2")
            .Add(&HC627, "AnalogBalance")
            .Add(&HC628, "AsShotNeutral")
            .Add(&HC629, "AsShotWhiteXY")
            .Add(&HC62A, "BaselineExposure")
            .Add(&HC62B, "BaselineNoise")
            .Add(&HC62C, "BaselineSharpness")
            .Add(&HC62D, "BayerGreenSplit")
            .Add(&HC62E, "LinearResponseLimit")
            .Add(&HC62F, "CameraSerialNumber")
            .Add(&HC630, "DNGLensInfo")
            .Add(&HC631, "ChromaBlurRadius")
            .Add(&HC632, "AntiAliasStrength")
            .Add(&HC633, "ShadowScale")
            .Add(&HC634, "SR2Private")
            .Add(&HC635, "MakerNoteSafety")
            .Add(&HC640, "RawImageSegmentation")
            .Add(&HC65A, "CalibrationIlluminant1")
            .Add(&HC65B, "CalibrationIlluminant2")
            .Add(&HC65C, "BestQualityScale")
            .Add(&HC65D, "RawDataUniqueID")
            .Add(&HC660, "AliasLayerMetadata")
            .Add(&HC68B, "OriginalRawFileName")
            .Add(&HC68C, "OriginalRawFileData")
            .Add(&HC68D, "ActiveArea")
            .Add(&HC68E, "MaskedAreas")
            .Add(&HC68F, "AsShotICCProfile")
            .Add(&HC690, "AsShotPreProfileMatrix")
            .Add(&HC691, "CurrentICCProfile")
            .Add(&HC692, "CurrentPreProfileMatrix")
            .Add(&HC6BF, "ColorimetricReference")
            .Add(&HC6D2, "PanasonicTitle")
            .Add(&HC6D3, "PanasonicTitle2")
            .Add(&HC6F3, "CameraCalibrationSig")
            .Add(&HC6F4, "ProfileCalibrationSig")
            .Add(&HC6F5, "ProfileIFD")
            .Add(&HC6F6, "AsShotProfileName")
            .Add(&HC6F7, "NoiseReductionApplied")
            .Add(&HC6F8, "ProfileName")
            .Add(&HC6F9, "ProfileHueSatMapDims")
            .Add(&HC6FA, "ProfileHueSatMapData1")
            .Add(&HC6FB, "ProfileHueSatMapData2")
            .Add(&HC6FC, "ProfileToneCurve")
            .Add(&HC6FD, "ProfileEmbedPolicy")
            .Add(&HC6FE, "ProfileCopyright")
            .Add(&HC714, "ForwardMatrix1")
            .Add(&HC715, "ForwardMatrix2")
            .Add(&HC716, "PreviewApplicationName")
            .Add(&HC717, "PreviewApplicationVersion")
            .Add(&HC718, "PreviewSettingsName")
            .Add(&HC719, "PreviewSettingsDigest")
            .Add(&HC71A, "PreviewColorSpace")
            ' &HC71B is 50971, the last of the five date IDs that GetEXIFValue reformats.
            .Add(&HC71B, "PreviewDateTime")
            .Add(&HC71C, "RawImageDigest")
            .Add(&HC71D, "OriginalRawFileDigest")
            .Add(&HC71E, "SubTileBlockSize")
            .Add(&HC71F, "RowInterleaveFactor")
            .Add(&HC725, "ProfileLookTableDims")
            .Add(&HC726, "ProfileLookTableData")
            .Add(&HC740, "OpcodeList1")
            .Add(&HC741, "OpcodeList2")
            .Add(&HC74E, "OpcodeList3")
            .Add(&HC761, "NoiseProfile")
            .Add(&HEA1C, "Padding")
            .Add(&HEA1D, "OffsetSchema")
            .Add(&HFDE8, "OwnerName")
            .Add(&HFDE9, "SerialNumber")
            .Add(&HFDEA, "Lens")
            .Add(&HFE00, "KDC_IFD")
            .Add(&HFE4C, "RawFile")
            .Add(&HFE4D, "Converter")
            ' &HFE4E, &HFE54, &HFE55 and &HFE56 reuse the names WhiteBalance, Contrast, Saturation
            ' and Sharpness. GetExifValueFromCode therefore decodes their codes with the same
            ' tables as &HA403, &HA408, &HA409 and &HA40A.
            .Add(&HFE4E, "WhiteBalance")
            .Add(&HFE51, "Exposure")
            .Add(&HFE52, "Shadows")
            .Add(&HFE53, "Brightness")
            .Add(&HFE54, "Contrast")
            .Add(&HFE55, "Saturation")
            .Add(&HFE56, "Sharpness")
            .Add(&HFE57, "Smoothness")
            .Add(&HFE58, "MoireFilter")
        End With

    End Sub

    ''' <summary>
    ''' Reads one EXIF tag, given as a decimal ID string, from a JPEG file and returns it as text.
    ''' Packed 64-bit rationals go through FormatTagRational, arrays are joined with spaces, five
    ''' date tags are reformatted when DateFormat holds a macro, and anything else goes through
    ''' ToString. Every failure, from a missing file to a bad ID or an absent tag, ends as an empty
    ''' string through the two Catch blocks.
    ''' </summary>
    Public Function GetEXIFValue(ByVal ExifTagID As String, ByVal ImageName As String,
                                 Optional ByVal DateFormat As String = "") As String

        Try
            ' Only .jpg and .jpeg pass, in any letter case because the extension is lowered first.
            ' Every other file returns "" without being opened.
            Select Case Path.GetExtension(ImageName).Trim.ToLower
                Case ".jpg", ".jpeg"
                Case Else : Return ""
            End Select

            ' The file is closed when the Using block is left, by a Return or a throw alike.
            Using fs As New FileStream(ImageName, FileMode.Open, FileAccess.Read, FileShare.Read)
            ' The file is opened read-only with FileShare.Read, so other readers are not blocked.
            ' All metadata queries below run while the stream is still open inside the Using
            ' block.
            Dim frame As BitmapFrame = CType(BitmapDecoder.Create(fs, _
            BitmapCreateOptions.PreservePixelFormat, BitmapCacheOption.None).Frames(0).Clone, BitmapFrame)

            Dim data As BitmapMetadata = frame.Metadata

            Dim Query As String
            ' ExifTagID is a decimal number held in a string. A non-numeric ID makes CDbl throw,
            ' and the outer Catch returns "". IDs below 1000 are looked up directly under the ifd
            ' block and all others under subifd, e.g. 306 gives "/app1/ifd/exif:{uint=306}" and
            ' 36867 gives "/app1/ifd/exif/subifd:{uint=36867}". A tag above 1000 that subifd lacks
            ' is looked up under the ifd block as well, where Copyright, XPTitle and XPAuthor sit.
            If CDbl(ExifTagID) < 1000 Then
                Query = "/app1/ifd/exif:{uint=" & ExifTagID & "}"
            Else
                Query = "/app1/ifd/exif/subifd:{uint=" & ExifTagID & "}"
            End If
            Try
                Dim result As Object = data.GetQuery(Query)
                ' When the first query finds nothing, the ifd-level query is tried; for an ID
                ' below 1000 this simply repeats the same query. If both miss, result stays
                ' Nothing. A date ID then returns "" from its own Try, and any other ID fails on
                ' result.ToString so the Catch below returns "".
                If result Is Nothing Then result = data.GetQuery("/app1/ifd/exif:{uint=" & ExifTagID & "}")
                ' A 64-bit result is read as one packed rational, signed (SRATIONAL) when it is an
                ' Int64 and unsigned when a ULong. BitConverter.GetBytes puts the
                ' low 32 bits first on little-endian hardware, so the numerator comes from the low
                ' half and the denominator from the high half. A negative Int64 makes
                ' Convert.ToUInt64 throw, and the tag then comes back as "".
                If TypeOf result Is ULong OrElse TypeOf result Is Int64 Then
                    ' An ExposureTime stored as 1/250 arrives as a ULong with 250 in its high half
                    ' and 1 in its low half. Its bytes are read back as numerator 1 and
                    ' denominator 250 and written as a fraction. Other tags are divided out
                    ' instead, e.g. an FNumber stored as 28/10 comes back as "2.8".
                    If CDbl(ExifTagID) = 33434 Or CDbl(ExifTagID) = 37377 Then
                        Return FormatTagRational(BitConverter.GetBytes(Convert.ToUInt64(result)), FormatInstr.FRACTION, TypeOf result Is Int64)
                    Else
                        Return FormatTagRational(BitConverter.GetBytes(Convert.ToUInt64(result)), FormatInstr.NO_OP, TypeOf result Is Int64)
                    End If
                ElseIf IsArray(result) Then
                    ' An array result becomes each element's ToString followed by one space, so
                    ' the text ends with a trailing space, e.g. elements 1, 2 and 3 give "1 2 3 ".
                    ' An empty array gives "". The 64-bit test above matches only a single value,
                    ' so an array of 64-bit values is written here as plain numbers.
                    Dim Layer1 As System.Array = CType(result, System.Array)
                    Dim J As String = ""
                    For Each I As Object In Layer1
                        J &= I.ToString & " "
                    Next
                    Return J
                ElseIf CDbl(ExifTagID) = 306 Or CDbl(ExifTagID) = 33450 Or CDbl(ExifTagID) = 36867 Or CDbl(ExifTagID) = 36868 Or CDbl(ExifTagID) = 50971 Then
                    Dim DateToExtract As String = ""
                    Try
                        If Not String.IsNullOrEmpty(result.ToString.Trim) Then
                            If Not String.IsNullOrEmpty(DateFormat.Trim) Then
                                ' Splitting on colons and the space turns a value of the form
                                ' "YYYY:MM:DD hh:mm:ss" into six parts. Any other count, e.g.
                                ' three parts from a value with no time, leaves DateToExtract
                                ' empty. A formatted request then returns "" rather than the raw
                                ' text.
                                Dim DateParts = result.ToString.Split(":"c, " "c)
                                If DateParts.Length = 6 Then
                                    Dim Year As Integer = 0
                                    ' A part that is not numeric stays 0. A zero year, month or
                                    ' day skips formatting below, while a zero hour, minute or
                                    ' second is kept.
                                    If IsNumeric(DateParts(0)) Then Year = DateParts(0)
                                    Dim Month As Integer = 0
                                    If IsNumeric(DateParts(1)) Then Month = DateParts(1)
                                    Dim Day As Integer = 0
                                    If IsNumeric(DateParts(2)) Then Day = DateParts(2)
                                    Dim Hour As Integer = 0
                                    If IsNumeric(DateParts(3)) Then Hour = DateParts(3)
                                    Dim Minute As Integer = 0
                                    If IsNumeric(DateParts(4)) Then Minute = DateParts(4)
                                    Dim Second As Integer = 0
                                    If IsNumeric(DateParts(5)) Then Second = DateParts(5)
                                    ' The macro is turned into a .NET custom format only after the
                                    ' parts have been parsed, so a value with the wrong shape
                                    ' never reaches this call.
                                    DateFormat = GetDateFormatFromMacro(DateFormat.Trim)
                                    If Year > 0 And Month > 0 And Day > 0 Then
                                        ' An out-of-range part, such as month 13 or second 60,
                                        ' makes the Date constructor throw, and the Catch below
                                        ' leaves DateToExtract empty. Month and weekday names come
                                        ' from LangCulture, so "MMMM" with "de-DE" gives German
                                        ' month names. A LangCulture of Nothing or an unknown
                                        ' culture name also throws into that Catch.
                                        DateToExtract = New Date(Year, Month, Day, Hour, Minute, Second).ToString(DateFormat,
                                            System.Globalization.CultureInfo.GetCultureInfo(LangCulture).DateTimeFormat)
                                    End If
                                End If
                            Else
                                ' With no macro, the stored string is returned unchanged.
                                DateToExtract = result.ToString
                            End If
                        End If
                    Catch ex As Exception

                    End Try
                    Return DateToExtract
                Else
                    ' Strings, integers and other single values use their default ToString, so a
                    ' numeric code comes back as digits for GetExifValueFromCode to translate.
                    Return result.ToString
                End If

            Catch ex As Exception
                Return ""
            End Try
            End Using
        Catch ex As Exception
            Return ""
        End Try

    End Function

    ''' <summary>
    ''' Turns packed rationals into text. FRACTION keeps them as fractions via UFraction, and NO_OP
    ''' divides them into decimals with at least one and at most five decimal places. Signed marks
    ''' signed rationals, whose negative numerators are written with a leading "-".
    ''' </summary>
    Friend Function FormatTagRational(ByVal Fraction As Byte(), ByVal instruction As FormatInstr, Optional ByVal Signed As Boolean = False) As String

        Try

            ' Fraction holds one or more 8-byte rationals in BitConverter order: the numerator in
            ' the first four bytes and the denominator in the next four. An empty array returns
            ' "". A length that is not a multiple of 8 makes the read of the last denominator
            ' throw, and the Catch then returns "" for the whole value.
            Dim Value As String = ""
            Dim i As Integer = 0
            While i < Fraction.Length
                ' The same four bytes are read twice, unsigned and signed, so the sign can be
                ' tested without changing the unsigned magnitude used below. The denominator is
                ' always read unsigned.
                Dim numerator As UInteger = BitConverter.ToUInt32(Fraction, i)
                Dim numeratorS As Integer = BitConverter.ToInt32(Fraction, i)
                Dim denominator As UInteger = BitConverter.ToUInt32(Fraction, i + 4)
                ' For signed rationals a negative numerator writes a "-" and then continues with
                ' its absolute value, e.g. -3/2 in NO_OP mode gives "-1.5".
                If Signed AndAlso numeratorS < 0 Then
                    Value = String.Concat(Value, "-")
                    ' Widening to Long before negating lets the most negative Int32 become
                    ' 2147483648, which fits a UInteger; negating it as an Integer would overflow.
                    numerator = CUInt(-CLng(numeratorS))
                End If

                If instruction = FormatInstr.FRACTION Then
                    Dim v As New UFraction(numerator, denominator)

                    Value = String.Concat(Value, v.ToString())
                Else
                    Dim v As Double
                    ' A zero denominator gives 0 instead of a division, so 5/0 is written as
                    ' "0.0".
                    If denominator <> 0 Then
                        v = numerator / denominator
                    Else
                        v = 0
                    End If
                    ' The format keeps one to five decimal places, e.g. 5/1 gives "5.0", 1/4 gives
                    ' "0.25" and 1/3 gives "0.33333". The decimal separator follows the current
                    ' thread culture.
                    Value = String.Concat(Value, v.ToString("0.0####"))
                End If
                ' A space goes between rationals but not after the last one, so the two rationals
                ' 1/2 and 3/4 give "0.5 0.75".
                If i + 8 < Fraction.Length Then
                    Value = String.Concat(Value, " ") 'Some array
                End If
                ' Advancing by 8 moves to the next numerator-and-denominator pair.
                i = i + 8
            End While
            Return Value
        Catch ex As Exception
            Return ""
        End Try

    End Function

    ''' <summary>
    ''' Reads one IPTC field, named by IPTCTag, from a JPEG's APP13 block and returns it as text.
    ''' Unlike GetEXIFValue, it has no Catch. A missing or unreadable file, a failed decode or a
    ''' failed culture lookup therefore reaches the caller as an exception. A non-JPEG extension
    ''' still returns "" at once.
    ''' </summary>
    Public Function GetIPTCValue(ByVal IPTCTag As String, ByVal ImageName As String, ByVal DateFormat As String) As String

        Dim Str As String = ""

        Select Case Path.GetExtension(ImageName).Trim.ToLower
            Case ".jpg", ".jpeg"
            Case Else : Return Str
        End Select

        ' The file is closed when the Using block is left, also when decoding or the query throws.
        Using fs As New FileStream(ImageName, FileMode.Open, FileAccess.Read, FileShare.Read)
        ' The first frame is decoded and cloned as in GetEXIFValue, and all reading happens before
        ' the Using block closes the stream.
        Dim frame As BitmapFrame = CType(BitmapDecoder.Create(fs, _
        BitmapCreateOptions.PreservePixelFormat, BitmapCacheOption.None).Frames(0).Clone, BitmapFrame)

        Dim data As BitmapMetadata = frame.Metadata
        ' The tag name is inserted as given into the query's {str=...} segment, spaces included.
        Dim result As Object = data.GetQuery("/app13/{ushort=0}/{ulonglong=61857348781060}/iptc/{str=" & IPTCTag & "}")

        ' An absent field returns "" before any formatting.
        If result Is Nothing Then Return ""
        ' Spaces are removed only for the date-name comparison below, so "Date Created" and
        ' "DateCreated" both count as a date field. The comparison is case-sensitive.
        Dim IPTCTagNoSpaces = IPTCTag.Replace(" ", "")

        ' Repeated fields arrive as an array and are joined like EXIF arrays, with each element
        ' followed by one space.
        If IsArray(result) Then
            Dim Layer1 As System.Array = CType(result, System.Array)
            Dim J As String = ""
            For Each I As Object In Layer1
                J &= I.ToString & " "
            Next
            Str = J
        ElseIf IPTCTagNoSpaces = "DateSent" Or IPTCTagNoSpaces = "ReleaseDate" Or IPTCTagNoSpaces = "ExpirationDate" Or
            IPTCTagNoSpaces = "ReferenceDate" Or IPTCTagNoSpaces = "DateCreated" Or IPTCTagNoSpaces = "DigitalCreationDate" Then
            Dim DateToExtract = result.ToString
            ' Reformatting needs a non-blank macro and an 8-character value read as YYYYMMDD.
            ' Otherwise the stored text is returned unchanged, whereas GetEXIFValue returns "" for
            ' a date it cannot parse.
            If Not String.IsNullOrEmpty(DateFormat.Trim) AndAlso result.ToString.Length = 8 Then
                Dim Year = result.ToString.Substring(0, 4)
                Dim Month = result.ToString.Substring(4, 2)
                Dim Day = result.ToString.Substring(6, 2)
                DateFormat = GetDateFormatFromMacro(DateFormat.Trim)
                Dim ExtractedDate As DateTime
                ' The pieces are reassembled as "YYYY-MM-DD" and parsed with the current culture.
                ' A failed parse, e.g. month "13", keeps the raw value instead of throwing.
                If DateTime.TryParse(Year & "-" & Month & "-" & Day, ExtractedDate) Then
                    ' Month and weekday names in the output follow LangCulture, while the parse
                    ' above used the current culture.
                    DateToExtract = ExtractedDate.ToString(DateFormat, System.Globalization.CultureInfo.GetCultureInfo(LangCulture).DateTimeFormat)
                End If
            End If
            Str = DateToExtract
        Else
            Str = result.ToString
        End If
        End Using

        Return Str

    End Function

    ''' <summary>
    ''' Translates a raw numeric code for the tag with the given integer ID into a readable label,
    ''' choosing the table by the tag's name in ExifTags. ExifTags must be filled by
    ''' InitializeExifTags first. An ID missing from it makes Item throw KeyNotFoundException, and
    ''' an ExifCode of Nothing throws at Trim. A blank code returns "".
    ''' </summary>
    Public Function GetExifValueFromCode(ByVal ExifTagID As Integer, ByVal ExifCode As String) As String

        ' Starting from the raw code means that a code missing from a branch without Case Else
        ' returns unchanged, e.g. SceneCaptureType "7" returns "7". The same holds for every tag
        ' name that has no branch.
        Dim ExifValue As String = ExifCode

        If ExifCode.Trim = "" Then Return ""

        Dim tagName As String = ExifTags.Item(ExifTagID)
        Select Case tagName
            Case "LightSource"
                ' Each branch but ApertureValue uses CInt. A non-numeric code, such as a
                ' space-separated array string from GetEXIFValue, throws InvalidCastException. A
                ' fractional code is rounded to the nearest even integer, e.g. "2.5" gives 2.
                Select Case CInt(ExifCode)
                    Case 0 : ExifValue = "unknown"
                    Case 1 : ExifValue = "Daylight"
                    Case 2 : ExifValue = "Fluorescent"
                    Case 3 : ExifValue = "Tungsten"
                    Case 17 : ExifValue = "Standard light A"
                    Case 18 : ExifValue = "Standard light B"
                    Case 19 : ExifValue = "Standard light C"
                    Case 20 : ExifValue = "D55"
                    Case 21 : ExifValue = "D65"
                    Case 22 : ExifValue = "D75"
                    Case 255 : ExifValue = "other"
                    ' Only LightSource, MeteringMode, Flash, SensingMethod, SceneType and
                    ' ColorSpace map unknown codes to a fixed word; the other branches fall back
                    ' to the raw code.
                    Case Else : ExifValue = "reserved"
                End Select
            Case "MeteringMode"
                Select Case CInt(ExifCode)
                    Case 0 : ExifValue = "unknown"
                    Case 1 : ExifValue = "Average"
                    Case 2 : ExifValue = "CenterWeightedAverage"
                    Case 3 : ExifValue = "Spot"
                    Case 4 : ExifValue = "MultiSpot"
                    Case 5 : ExifValue = "Pattern"
                    Case 6 : ExifValue = "Partial"
                    Case 255 : ExifValue = "Other"
                    Case Else : ExifValue = "reserved"
                End Select
            Case "Flash"
                Select Case CInt(ExifCode)
                    ' Flash codes are matched as whole numbers, not as bit fields, so a code such
                    ' as 24 that no Case lists becomes "reserved".
                    Case 0 : ExifValue = "Flash did not fire"
                    Case 1 : ExifValue = "Flash fired"
                    Case 5 : ExifValue = "Strobe return light not detected"
                    Case 7 : ExifValue = "Strobe return light detected"
                    Case 9 : ExifValue = "Flash fired, compulsory flash mode"
                    Case 13 : ExifValue = "Flash fired, compulsory flash mode, return light not detected"
                    Case 15 : ExifValue = "Flash fired, compulsory flash mode, return light detected"
                    Case 16 : ExifValue = "Flash did not fire, compulsory flash mode"
                    Case Else : ExifValue = "reserved"
                End Select
            Case "ApertureValue"
                ' An APEX aperture value Av is shown as its f-number, 2^(Av/2), with one decimal
                ' place, e.g. "5.0" gives "5.7".
                ExifValue = (2 ^ (CDbl(ExifCode) / 2)).ToString("0.0")
            Case "SensingMethod"
                Select Case CInt(ExifCode)
                    Case 1 : ExifValue = "Not defined"
                    Case 2 : ExifValue = "One-chip color area sensor"
                    Case 3 : ExifValue = "Two-chip color area sensor"
                    Case 4 : ExifValue = "Three-chip color area sensor"
                    Case 5 : ExifValue = "Color sequential area sensor"
                    Case 7 : ExifValue = "Trilinear sensor"
                    Case 8 : ExifValue = "Color sequential linear sensor"
                    ' This fallback text starts with a space, so it differs from the "reserved"
                    ' that the other branches return.
                    Case Else : ExifValue = " reserved"
                End Select
            Case "SceneType"
                Select Case CInt(ExifCode)
                    Case 1 : ExifValue = "A directly photographed image"
                    ' Every code other than 1, including 0, is reported as not directly
                    ' photographed.
                    Case Else : ExifValue = "Not a directly photographed image"
                End Select
            Case "SceneCaptureType"
                Select Case CInt(ExifCode)
                    Case 0 : ExifValue = "Standard"
                    Case 1 : ExifValue = "Landscape"
                    Case 2 : ExifValue = "Portrait"
                    Case 3 : ExifValue = "Night scene"
                End Select
            Case "CFAPattern"
                Select Case CInt(ExifCode)
                    Case 0 : ExifValue = "Red"
                    Case 1 : ExifValue = "Green"
                    Case 2 : ExifValue = "Blue"
                    Case 3 : ExifValue = "Cyan"
                    Case 4 : ExifValue = "Magenta"
                    Case 5 : ExifValue = "Yellow"
                    Case 6 : ExifValue = "White"
                End Select
            Case "CustomRendered"
                Select Case CInt(ExifCode)
                    Case 0 : ExifValue = "Normal process"
                    Case 1 : ExifValue = "Custom process"
                End Select
            Case "ExposureMode"
                Select Case CInt(ExifCode)
                    Case 0 : ExifValue = "Auto exposure"
                    Case 1 : ExifValue = "Manual exposure"
                    Case 2 : ExifValue = "Auto bracket"
                End Select
            Case "WhiteBalance"
                Select Case CInt(ExifCode)
                    Case 0 : ExifValue = "Auto white balance"
                    Case 1 : ExifValue = "Manual white balance"
                End Select
            Case "GainControl"
                Select Case CInt(ExifCode)
                    Case 0 : ExifValue = "None"
                    Case 1 : ExifValue = "Low gain up"
                    Case 2 : ExifValue = "High gain up"
                    Case 3 : ExifValue = "Low gain down"
                    Case 4 : ExifValue = "High gain down"
                End Select
            ' Contrast and Sharpness share one table, and through ExifTags these names also cover
            ' &HFE54 and &HFE56.
            Case "Contrast", "Sharpness"
                Select Case CInt(ExifCode)
                    Case 0 : ExifValue = "Normal"
                    Case 1 : ExifValue = "Soft"
                    Case 2 : ExifValue = "Hard"
                End Select
            Case "Saturation"
                Select Case CInt(ExifCode)
                    Case 0 : ExifValue = "Normal"
                    Case 1 : ExifValue = "Low saturation"
                    Case 2 : ExifValue = "High saturation"
                End Select
            Case "SubjectDistanceRange"
                Select Case CInt(ExifCode)
                    Case 0 : ExifValue = "Unknown"
                    Case 1 : ExifValue = "Macro"
                    Case 2 : ExifValue = "Close view"
                    Case 3 : ExifValue = "Distant view"
                End Select
            Case "OldSubfileType"
                Select Case CInt(ExifCode)
                    Case 1 : ExifValue = "Full-resolution image data"
                    Case 2 : ExifValue = "Reduced-resolution image data"
                    Case 3 : ExifValue = "A single page of a multi-page image"
                End Select
            Case "Thresholding"
                Select Case CInt(ExifCode)
                    Case 1 : ExifValue = "No dithering or halftoning has been applied to the image data."
                    Case 2 : ExifValue = "An ordered dither or halftone technique has been applied to the image data."
                    Case 3 : ExifValue = "A randomized process such as error diffusion has been applied to the image data."
                End Select
            Case "Orientation"
                Select Case CInt(ExifCode)
                    Case 1 : ExifValue = "Top Left"
                    Case 2 : ExifValue = "Top RIght"
                    Case 3 : ExifValue = "Bottom Right"
                    Case 4 : ExifValue = "Bottom Left"
                    Case 5 : ExifValue = "Left Top"
                    Case 6 : ExifValue = "Right Top"
                    Case 7 : ExifValue = "Right Bottom"
                    Case 8 : ExifValue = "Left Bottom"
                End Select
            Case "PlanarConfiguration"
                Select Case CInt(ExifCode)
                    Case 1 : ExifValue = "Chunky format"
                    Case 2 : ExifValue = "Planar format"
                End Select
            Case "ResolutionUnit"
                Select Case CInt(ExifCode)
                    Case 1 : ExifValue = "No-Unit"
                    Case 2 : ExifValue = "Inch"
                    Case 3 : ExifValue = "Centimeter"
                End Select
            Case "Predictor"
                Select Case CInt(ExifCode)
                    Case 1 : ExifValue = "None"
                    Case 2 : ExifValue = "Horizontal differencing"
                End Select
            Case "CleanFaxData"
                Select Case CInt(ExifCode)
                    Case 0 : ExifValue = "Clean"
                    Case 1 : ExifValue = "Regenerated"
                    Case 2 : ExifValue = "Unclean"
                End Select
            Case "InkSet"
                Select Case CInt(ExifCode)
                    Case 1 : ExifValue = "CMYK"
                    Case 2 : ExifValue = "Not CMYK"
                End Select
            Case "ExtraSamples"
                Select Case CInt(ExifCode)
                    Case 0 : ExifValue = "Unspecified data"
                    Case 1 : ExifValue = "Associated alpha data"
                    Case 2 : ExifValue = "Unassociated alpha data"
                End Select
            Case "SampleFormat"
                Select Case CInt(ExifCode)
                    Case 1 : ExifValue = "Unsigned"
                    Case 2 : ExifValue = "Signed"
                    Case 3 : ExifValue = "Float"
                    Case 4 : ExifValue = "Undefined"
                    Case 5 : ExifValue = "Complex int"
                    Case 6 : ExifValue = "Complex float"
                End Select
            Case "Indexed"
                Select Case CInt(ExifCode)
                    Case 0 : ExifValue = "Not Indexed"
                    Case 1 : ExifValue = "Indexed"
                End Select
            Case "OPIProxy"
                Select Case CInt(ExifCode)
                    Case 0 : ExifValue = "Higher resolution image does not exist"
                    Case 1 : ExifValue = "Higher resolution image exists"
                End Select
            Case "ProfileType"
                Select Case CInt(ExifCode)
                    Case 0 : ExifValue = "Unspecified"
                    Case 1 : ExifValue = "Group 3 fax"
                End Select
            Case "FaxProfile"
                Select Case CInt(ExifCode)
                    Case 0 : ExifValue = "Unknown"
                    Case 1 : ExifValue = "Minimal Black & White lossless, Profile S"
                    Case 2 : ExifValue = "Extended Black & White lossless, Profile F"
                    Case 3 : ExifValue = "Lossless JBIG Black & White, Profile J"
                    Case 4 : ExifValue = "Lossy Color and Grayscale, Profile C"
                    Case 5 : ExifValue = "Lossless Color and Grayscale, Profile L"
                    Case 6 : ExifValue = "Mixed Raster Content, Profile M"
                    Case 7 : ExifValue = "Profile T"
                    Case 255 : ExifValue = "Multi Profiles"
                End Select
            Case "CodingMethods"
                Select Case CInt(ExifCode)
                    Case 0 : ExifValue = "Unspecified compression"
                    Case 1 : ExifValue = "Modified Huffman"
                    Case 2 : ExifValue = "Modified Read"
                    Case 3 : ExifValue = "Modified MR"
                    Case 4 : ExifValue = "JBIG"
                    Case 5 : ExifValue = "Baseline JPEG"
                    Case 6 : ExifValue = "JBIG color"
                End Select
            Case "JPEGProc"
                Select Case CInt(ExifCode)
                    Case 1 : ExifValue = "Baseline Sequential Process"
                    Case 14 : ExifValue = "Lossless Process with Huffman coding"
                End Select
            Case "YCbCrPositioning"
                Select Case CInt(ExifCode)
                    Case 1 : ExifValue = "Centered"
                    Case 2 : ExifValue = "Co-sited"
                End Select
            Case "MDFileTag"
                Select Case CInt(ExifCode)
                    Case 2 : ExifValue = "Squary root data format"
                    Case 128 : ExifValue = "Linear data format"
                End Select
            Case "RasterPadding"
                Select Case CInt(ExifCode)
                    Case 0 : ExifValue = "Byte"
                    Case 1 : ExifValue = "Word"
                    Case 2 : ExifValue = "Long Word"
                    Case 9 : ExifValue = "Sector"
                    Case 10 : ExifValue = "Long Sector"
                End Select
            Case "ImageColorIndicator"
                Select Case CInt(ExifCode)
                    Case 0 : ExifValue = "Unspecified Image Color"
                    Case 1 : ExifValue = "Specified Image Color"
                End Select
            Case "BackgroundColorIndicator"
                Select Case CInt(ExifCode)
                    Case 0 : ExifValue = "Unspecified Background Color"
                    Case 1 : ExifValue = "Specified Background Color"
                End Select
            Case "HCUsage"
                Select Case CInt(ExifCode)
                    Case 0 : ExifValue = "CT"
                    Case 1 : ExifValue = "Line Art"
                    Case 2 : ExifValue = "Trap"
                End Select
            Case "ExposureProgram"
                Select Case CInt(ExifCode)
                    Case 0 : ExifValue = "Not Defined"
                    Case 1 : ExifValue = "Manual"
                    Case 2 : ExifValue = "Program AE"
                    Case 3 : ExifValue = "Aperture-priority AE"
                    Case 4 : ExifValue = "Shutter speed priority AE"
                    Case 5 : ExifValue = "Creative (Slow speed)"
                    Case 6 : ExifValue = "Action (High speed)"
                    Case 7 : ExifValue = "Portrait"
                    Case 8 : ExifValue = "Landscape"
                    Case 9 : ExifValue = "Bulb"
                End Select
            Case "SensitivityType"
                Select Case CInt(ExifCode)
                    Case 0 : ExifValue = "Unknown"
                    Case 1 : ExifValue = "Standard Output Sensitivity"
                    Case 2 : ExifValue = "Recommended Exposure Index"
                    Case 3 : ExifValue = "ISO Speed"
                    Case 4 : ExifValue = "Standard Output Sensitivity and Recommended Exposure Index"
                    Case 5 : ExifValue = "Standard Output Sensitivity and ISO Speed"
                    Case 6 : ExifValue = "Recommended Exposure Index and ISO Speed"
                    Case 7 : ExifValue = "Standard Output Sensitivity, Recommended Exposure Index and ISO Speed"
                End Select
            Case "FocalPlaneResolutionUnit"
                Select Case CInt(ExifCode)
                    Case 1 : ExifValue = "None"
                    Case 2 : ExifValue = "Inches"
                    Case 3 : ExifValue = "Centimeter"
                    Case 4 : ExifValue = "Millimeter"
                    Case 5 : ExifValue = "um"
                End Select
            Case "Transformation"
                Select Case CInt(ExifCode)
                    Case 0 : ExifValue = "Horizontal"
                    Case 1 : ExifValue = "Mirror vertical"
                    Case 2 : ExifValue = "Mirror horizontal"
                    Case 3 : ExifValue = "Rotate 180"
                    Case 4 : ExifValue = "Rotate 90 CW"
                    Case 5 : ExifValue = "Mirror horizontal and rotate 90 CW"
                    Case 6 : ExifValue = "Mirror horizontal and rotate 270 CW"
                    Case 7 : ExifValue = "Rotate 270 CW"
                End Select
            Case "Uncompressed"
                Select Case CInt(ExifCode)
                    Case 0 : ExifValue = "No"
                    Case 1 : ExifValue = "Yes"
                End Select
            Case "ImageDataDiscard", "AlphaDataDiscard"
                Select Case CInt(ExifCode)
                    Case 0 : ExifValue = "Full Resolution "
                    Case 1 : ExifValue = "Flexbits Discarded"
                    Case 2 : ExifValue = "HighPass Frequency Data Discarded"
                    Case 3 : ExifValue = "Highpass and LowPass Frequency Data Discarded"
                End Select
            Case "CFALayout"
                Select Case CInt(ExifCode)
                    Case 1 : ExifValue = "Rectangular"
                    Case 2 : ExifValue = "Even columns offset down 1/2 row"
                    Case 3 : ExifValue = "Even columns offset up 1/2 row"
                    Case 4 : ExifValue = "Even rows offset right 1/2 column"
                    Case 5 : ExifValue = "Even rows offset left 1/2 column"
                    Case 6 : ExifValue = "Even rows offset up by 1/2 row, even columns offset left by 1/2 column"
                    Case 7 : ExifValue = "Even rows offset up by 1/2 row, even columns offset right by 1/2 column"
                    Case 8 : ExifValue = "Even rows offset down by 1/2 row, even columns offset left by 1/2 column"
                    Case 9 : ExifValue = "Even rows offset down by 1/2 row, even columns offset right by 1/2 column"
                End Select
            Case "MakerNoteSafety"
                Select Case CInt(ExifCode)
                    Case 0 : ExifValue = "Unsafe"
                    Case 1 : ExifValue = "Safe"
                End Select
            Case "ProfileEmbedPolicy"
                Select Case CInt(ExifCode)
                    Case 0 : ExifValue = "Allow Copying"
                    Case 1 : ExifValue = "Embed if Used"
                    Case 2 : ExifValue = "Never Embed"
                    Case 3 : ExifValue = "No Restrictions"
                End Select
            Case "PreviewColorSpace"
                Select Case CInt(ExifCode)
                    Case 0 : ExifValue = "Unknown"
                    Case 1 : ExifValue = "Gray Gamma 2.2"
                    Case 2 : ExifValue = "sRGB"
                    Case 3 : ExifValue = "Adobe RGB"
                    Case 4 : ExifValue = "ProPhoto RGB"
                End Select
            Case "ColorSpace"
                Select Case CInt(ExifCode)
                    Case 1 : ExifValue = "sRGB"
                    ' 65535 is matched as an integer, so the code must arrive as "65535"; any
                    ' other number, such as "-1", falls to Reserved.
                    Case 65535 : ExifValue = "Uncalibrated"
                    Case Else : ExifValue = "Reserved"
                End Select
            ' Any tag name without a branch, such as ExposureTime or ISO, returns the code as
            ' given, untrimmed.
            Case Else
                ExifValue = ExifCode
        End Select

        Return ExifValue

    End Function


    ''' <summary>
    ''' Loads the interface language. Lang is read from the current user's registry, then every
    ''' phrase from the matching phrases.lr XML file goes into Phrases. Lang ends as "en" when the
    ''' registry has no value, when Mode is "Free", or after any load failure. Exceptions never
    ''' leave this method.
    ''' </summary>
    Public Sub ReadLanguage()

        Try
            ' An empty or missing registry value is replaced by "en" two lines below.
            Lang = GetRegValue(Microsoft.Win32.Registry.CurrentUser, "Software\Landaren\uMark", "Lang")

            ' The Mode test below runs after this call, so any change CheckLicense makes to Mode
            ' takes effect for the language choice.
            CheckLicense()

            If String.IsNullOrEmpty(Lang) Then Lang = "en"
            If Mode = "Free" Then Lang = "en"

            ' The phrase file path is the application's base directory plus Languages, the Lang
            ' code and phrases.lr, so each language has its own folder.
            Dim LangPhrasesFile = AppDomain.CurrentDomain.BaseDirectory & "\Languages\" & Lang & "\phrases.lr"
            ' Phrases is created before the file is loaded. A missing or unreadable file falls back
            ' to the English phrases; only when those fail too does the table stay empty.
            Phrases = New Hashtable
            Dim LangDoc As New XmlDocument
            Try
                LangDoc.Load(LangPhrasesFile)
            Catch ex As Exception
                Lang = "en"
                LangDoc.Load(AppDomain.CurrentDomain.BaseDirectory & "\Languages\en\phrases.lr")
            End Try
            Dim PhrasesNode As XmlNode
            ' The file must have a LanguagePhrases root with a Phrases child. Without it,
            ' PhrasesNode is Nothing, reading ChildNodes throws, and the outer Catch leaves
            ' Phrases empty.
            PhrasesNode = LangDoc.SelectSingleNode("LanguagePhrases/Phrases")

            ' The For Each casts each child to XmlElement. A comment node among the phrases fails
            ' that cast outside the inner Try, so loading stops there and only the earlier phrases
            ' are kept.
            For Each Ph As XmlElement In PhrasesNode.ChildNodes
                Try
                    ' Keys are the id attributes. A duplicate id makes Hashtable.Add throw, and a
                    ' missing id attribute throws on .Value. Either way that phrase is skipped,
                    ' Lang is set to "en", and the loop goes on with the rest of the same file.
                    Phrases.Add(Ph.Attributes("id").Value, Ph.InnerText.Trim)
                Catch ex As Exception
                    Lang = "en"
                End Try
            Next
            PhrasesNode = Nothing

        Catch ex As Exception
            ' Any other failure, such as a registry read error or a missing English file, also
            ' ends with Lang "en". Phrases keeps what it held at that point, which is the previous
            ' call's table if the failure came before it was replaced.
            Lang = "en"
        End Try

    End Sub

    ''' <summary>
    ''' Walks a metadata block depth-first and appends one RawMetadataItem to AllMetadataItems for
    ''' each query it enumerates, recording the full path, the raw value and the caller's Type. A
    ''' value that is itself a metadata block is entered recursively with the longer path as prefix,
    ''' so a parent item is always added before its children. If AllMetadataItems is Nothing, the
    ''' first Add throws and the outer Catch ends the walk with nothing added.
    ''' </summary>
    Public Sub CaptureMetadata(ByVal imageMetadata As ImageMetadata, ByVal query As String, ByVal Type As Integer)
        Try

            ' An ImageMetadata that is not a BitmapMetadata, or Nothing, makes TryCast give
            ' Nothing, and the method then adds nothing.
            Dim metaData As BitmapMetadata = TryCast(imageMetadata, BitmapMetadata)

            If Not IsNothing(metaData) Then
                ' Enumerating a BitmapMetadata yields the query strings of its direct children,
                ' relative to this block.
                For Each metadataQuery As String In metaData
                    ' The path is built by plain concatenation, e.g. prefix "/app1" and child
                    ' query "/ifd" give "/app1/ifd". The first call supplies the starting prefix.
                    Dim fullQuery As String = query & metadataQuery
                    ' GetQuery takes the relative query because it runs on this block, not on the
                    ' root.
                    Dim value As Object = metaData.GetQuery(metadataQuery)

                    Dim TempMD As New RawMetadataItem
                    TempMD.location = fullQuery
                    TempMD.value = value
                    TempMD.type = Type

                    ' The item is added before recursing, so a nested block appears in the list as
                    ' its own item and again through its children.
                    AllMetadataItems.Add(TempMD)

                    Dim metadataValue As BitmapMetadata = TryCast(value, BitmapMetadata)
                    If metadataValue IsNot Nothing Then
                        Try
                            ' Each call also catches its own errors, so a failure deep in a child
                            ' block stops only that block's walk and the remaining siblings here
                            ' are still visited. A failure at this level, such as a throwing
                            ' GetQuery, ends the rest of this block's items through the outer
                            ' Catch.
                            CaptureMetadata(metadataValue, fullQuery, Type)
                        Catch ex As Exception

                        End Try
                    End If
                Next
            End If

        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' How FormatTagRational writes rationals: FRACTION as reduced fractions, NO_OP as decimals.
    ''' </summary>
    Enum FormatInstr
        FRACTION
        NO_OP
    End Enum

    ''' <summary>
    ''' Turns the date part of a macro, such as "DD.MM.YYYY" in &lt;&lt;CREATEDATE[DD.MM.YYYY]&gt;&gt;,
    ''' into a .NET date format ("dd\.MM\.yyyy"). Tokens, case-sensitive: YYYY YY (year), MMMM MMM MM M
    ''' (month name, short name, two digits, digits), DDDD DDD DD D (weekday name, short name, day in
    ''' two digits, digits), hh mm ss (24-hour time). Every other character stays literal text. A
    ''' macro without any token gives "".
    ''' </summary>
    Public Function GetDateFormatFromMacro(ByVal Macro As String) As String
        ' Tokens and Formats are parallel arrays: Tokens(t) becomes Formats(t). Longer tokens come
        ' before shorter ones with the same letter because FindIndex takes the first match, so
        ' "YYYY" is never read as two "YY".
        Dim Tokens() As String = {"YYYY", "YY", "MMMM", "MMM", "MM", "M", "DDDD", "DDD", "DD", "D", "hh", "mm", "ss"}
        ' Upper-case macro D maps to lower-case .NET d for days, and hh maps to HH, the 24-hour
        ' hour. Lower-case mm stays minutes and upper-case MM stays months.
        Dim Formats() As String = {"yyyy", "yy", "MMMM", "MMM", "MM", "M", "dddd", "ddd", "dd", "d", "HH", "mm", "ss"}
        Dim DateFormat As New StringBuilder
        Dim TokenCount As Integer = 0
        Dim i As Integer = 0
        ' Each pass consumes either a whole token or one literal character, so the loop ends after
        ' at most Macro.Length passes. An empty macro skips it.
        While i < Macro.Length
            Dim Rest As String = Macro.Substring(i)
            ' Matching is ordinal and case-sensitive, so "yyyy" in lower case is not a token; each
            ' of its letters becomes literal text.
            Dim t As Integer = Array.FindIndex(Tokens, Function(tk) Rest.StartsWith(tk, StringComparison.Ordinal))
            If t >= 0 Then
                DateFormat.Append(Formats(t))
                TokenCount += 1
                ' The index skips the whole matched token, e.g. four characters for "YYYY" or
                ' "MMMM".
                i += Tokens(t).Length
            Else
                ' Every character that is not a token is escaped with a backslash so .NET prints
                ' it as is. This keeps "/" and ":" from becoming the culture's separators, and
                ' letters such as "T" or "z" from acting as format codes. E.g. "YYY" gives "yy"
                ' for the first two letters and "\Y" for the third.
                DateFormat.Append("\").Append(Macro(i))
                i += 1
            End If
        End While
        ' A macro made only of literals, such as "xyz", gives an empty format rather than a string
        ' of escaped characters.
        If TokenCount = 0 Then Return ""
        ' A one-letter format such as "d" would be read as a standard format; "%" makes it custom.
        If DateFormat.Length = 1 Then DateFormat.Insert(0, "%")
        Return DateFormat.ToString
    End Function

End Module
