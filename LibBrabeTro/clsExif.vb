' Reads camera metadata from a GDI+ Image's property items into typed fields and a display
' collection, and writes or copies property items between images. Read loads a tag lookup XML
' resource once per instance, in German or the other language, then calls Clear. It walks
' PropertyItems: known tag ids fill fields, while other ids are looked up by hex id in the XML and
' added to _ExifProperties as name/value rows. GetExifProperties then appends localized summary
' rows built from the fields. Most methods guard their body with their own Static semaphore of
' initial count 1, so only one caller at a time enters that method. For Shared methods that holds
' across all instances, for instance methods per instance.
Imports System.IO
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Threading
Imports System.xml
Imports LibBrabeTro.My.Resources

Public Class clsExif
    Private _make As String
    Private _model As String
    Private _userComment As String
    ''' <summary>
    ''' Seconds as read from the ExposureTime tag, for example 0.004 for a 1/250 shutter, or derived
    ''' from the APEX tag.
    ''' </summary>
    Private _exposureTime As Single
    Private _aperture As Single
    Private _iso As Integer
    ''' <summary>
    ''' Created lazily by Read or GetExifProperties. Clear empties it instead of replacing it, so a
    ''' reference taken from ExifProperties changes on the next Read.
    ''' </summary>
    Private _ExifProperties As clsCol.clsColExif
    Private _DateTimeTaken As String
    Private _ImageDescription As String
    Private _FocalLength As Single
    ''' <summary>
    ''' Loaded on the first Read of this instance and reused afterwards. The language choice is
    ''' fixed at that moment.
    ''' </summary>
    Private _XMLDOC As XmlDocument

    Public ReadOnly Property FocalLength As Single
        Get
            Return _FocalLength
        End Get
    End Property

    Public ReadOnly Property ImageDescription As String
        Get
            Return _ImageDescription
        End Get
    End Property

    Public ReadOnly Property DateTimeTaken As String
        Get
            Return _DateTimeTaken
        End Get
    End Property

    Public ReadOnly Property Make As String
        Get
            Return _make
        End Get
    End Property

    Public ReadOnly Property ExifProperties As clsCol.clsColExif
        Get
            Return _ExifProperties
        End Get
    End Property

    Public ReadOnly Property Model As String
        Get
            Return _model
        End Get
    End Property

    Public ReadOnly Property UserComment As String
        Get
            Return _userComment
        End Get
    End Property

    Public ReadOnly Property ExposureTime As Double
        Get
            Return _exposureTime
        End Get
    End Property

    Public ReadOnly Property Aperture() As Double
        Get
            Return _aperture
        End Get
    End Property

    Public ReadOnly Property Iso() As Integer
        Get
            Return _iso
        End Get
    End Property

    Public Sub New()
        Clear()
    End Sub


    ''' <summary>
    ''' Converts Exif DateTimeTaken to System Datetype. If error occurs MinValue is retourned
    ''' </summary>
    ''' <param name="s"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function DateTimeTakenToDate(ByVal s As String) As DateTime
        ' Static in a Shared function, so one semaphore serializes every caller in the process.
        Static sem As New Semaphore(1, ClsGlobal.gmaxThreadCount + 2)
        ClsGlobal.gStatus = "clsExif.DateTimeTakenToDate Start"
        Try
            sem.WaitOne()
            Dim sep() As Char = {":"c, " "c}

            ' Expects the EXIF layout "YYYY:MM:DD hh:mm:ss", which splits into exactly six parts.
            ' Fewer parts or non-numeric parts throw to the caller; the Finally still releases the
            ' semaphore.
            Dim splStr() As String = s.Split(sep)
            Dim Year As String = splStr(0)
            Dim Month As String = splStr(1)
            Dim Day As String = splStr(2)
            Dim Hour As String = splStr(3)
            Dim Minute As String = splStr(4)
            Dim Second As String = splStr(5)

            ' Only a zero year, month or day yields MinValue. An all-zero stamp such as
            ' "0000:00:00 00:00:00" would otherwise make the DateTime constructor throw.
            If (CInt(Year) <> 0) AndAlso (CInt(Month) <> 0) AndAlso (CInt(Day) <> 0) Then
                ' The string parts are converted to Integer implicitly for the constructor.
                Return New DateTime(Year, Month, Day, Hour, Minute, Second)
            Else
                Return DateTime.MinValue
            End If
        Finally
            sem.Release()
        End Try
    End Function

    ''' <summary>
    ''' Copies source items onto the target one by one through clsGrafics.SetImgPropertyItem.
    ''' Returns at once when the source has no items, leaving the target untouched.
    ''' </summary>
    Public Shared Sub Copy(ByRef sourceImage As Image, ByRef targetImage As Image)
        ClsGlobal.gStatus = "clsExif.Copy Start"
        ' Farbraum, ist in den pictureproperties nicht extra drinn / bzw. für jpg ohne belang
        ' thumbnail daten ignorieren, deshalb werte !=1 ignorieren
        If Not ContainsProperties(sourceImage) Then Exit Sub

        Try
            For Each Prop As Imaging.PropertyItem In sourceImage.PropertyItems
                ' Skips items of type UnsignedByte and the thumbnail format and length tags. Any
                ' exception ends the loop silently, and items copied before it stay on the target.
                If Prop.Type <> ExifDataType.UnsignedByte AndAlso Prop.Id <> ExifTag.ThumbnailFormat AndAlso Prop.Id <> ExifTag.ThumbnailLength Then
                    clsGrafics.SetImgPropertyItem(targetImage, Prop)
                End If
            Next
        Catch ex As Exception
        End Try

        ClsGlobal.gStatus = "clsExif.Copy Finished"
    End Sub

    Public Sub Read(FileName As String)
        ' FileShare.ReadWrite lets the file be opened even while another handle has it open for
        ' writing. The image is disposed right after parsing, so only the field values outlive
        ' this call.
        Using strm As New System.IO.FileStream(FileName, System.IO.FileMode.Open, System.IO.FileAccess.Read, System.IO.FileShare.ReadWrite)
            Using Image As Image = Image.FromStream(strm)
                Read(Image)
            End Using
        End Using

    End Sub


    Public Sub Read(ByRef image As Image)
        ' Static in an instance method, so this semaphore and xmlroot are per instance. Two
        ' instances can run Read at the same time.
        Static sem As New Semaphore(1, Environment.ProcessorCount + 2)
        Static xmlroot As XmlElement
        Dim intValue As Integer

        Try
            sem.WaitOne()
            Dim strValue As String = ""
            If _XMLDOC Is Nothing Then
                ' Xml Datei für konvertierung exif tahs in lesbaren text öffnen
                _XMLDOC = New XmlDocument
                If ClsGlobal.Language(True) = "Deutsch" Then
                    _XMLDOC.LoadXml(My.Resources.EXIFD)
                Else
                    _XMLDOC.LoadXml(My.Resources.EXIF)
                End If
                xmlroot = _XMLDOC.Item("root")
                ' If the resource has no root element, _XMLDOC stays set while xmlroot stays
                ' Nothing. Later Reads then skip loading and throw at the unknown-tag branch
                ' instead.
                If xmlroot Is Nothing Then Throw New ApplicationException("Root not found!")
            End If
            ' Pictureproperties bilden
            Clear()

            ' Wenn keine Property s dann raus, prevent out of range
            If Not ContainsProperties(image) Then Exit Sub

            For Each pImageProperty As Imaging.PropertyItem In image.PropertyItems
                Select Case pImageProperty.Id
                    Case ExifTag.Make
                        _make = GetAscii(pImageProperty.Value)
                    Case ExifTag.Model
                        _model = GetAscii(pImageProperty.Value)
                    Case ExifTag.UserComment
                        ' A camera's comment (type Undefined) starts with an 8-byte character code (e.g. "ASCII" and three
                        ' NULs) and has no NUL at its end; the program writes its own as an ASCII string.
                        _userComment = If(pImageProperty.Type = ExifDataType.Undefined, Encoding.UTF8.GetString(pImageProperty.Value.Skip(8).ToArray()).Trim(ChrW(0), " "c), GetAscii(pImageProperty.Value))
                    Case ExifTag.ExposureTime
                        ' ExposureTime and ExposureTimeApex both set the exposure time, and Aperture
                        ' and ApertureApex both set the aperture. Whichever comes later in PropertyItems
                        ' wins.
                        _exposureTime = GetRational(pImageProperty.Value)
                    Case ExifTag.ExposureTimeApex
                        Dim ss As Double = GetRational(pImageProperty.Value)
                        ' APEX shutter value to seconds. For example, ss = 7 gives 1/2^7 = 1/128 ≈
                        ' 0.0078 s.
                        _exposureTime = Convert.ToSingle((1 / ((2) ^ ss)))
                    Case ExifTag.Aperture
                        _aperture = GetRational(pImageProperty.Value)
                    Case ExifTag.ApertureApex
                        Dim av As Double = GetRational(pImageProperty.Value)
                        ' APEX aperture value to f-number. For example, av = 5 gives 2^2.5 ≈ 5.66.
                        _aperture = Convert.ToSingle(Math.Pow(2, av / 2))
                    Case ExifTag.ExifIDDateTimeTaken
                        _DateTimeTaken = GetAscii(pImageProperty.Value)
                    Case ExifTag.Iso
                        ' Only the first 16-bit value is used, even when the tag holds several.
                        _iso = GetShort(pImageProperty.Value)
                    Case ExifTag.ImageDescription
                        _ImageDescription = GetAscii(pImageProperty.Value)
                    Case ExifTag.FocalLength
                        _FocalLength = GetRational(pImageProperty.Value)
                    Case Else
                        If _ExifProperties Is Nothing Then _ExifProperties = New clsCol.clsColExif

                        ' EXIF Settings auslesen from HTML Seite 
                        Dim strVal As String = pImageProperty.Id.ToString("x4")
                        If xmlroot Is Nothing Then Throw New ApplicationException("Root is nothing!")
                        ' The element name is "HexID0x" plus four lowercase hex digits. For
                        ' example, id &HA401 looks up "HexID0xa401"; ids missing from the XML add
                        ' no row.
                        Dim elem As XmlElement = xmlroot.Item("HexID0x" & strVal)

                        If elem IsNot Nothing Then
                            Dim name As String = elem.GetAttribute("Name")
                            Dim Type As String = elem.GetAttribute("Type")
                            Dim ValueType As String = elem.GetAttribute("ValueType")

                            ' Only entries typed int16u produce a row. Every other XML type is
                            ' skipped without a row.
                            If Type = "int16u" Then
                                intValue = GetShort(pImageProperty.Value)
                                If ValueType = "INT" Then
                                    ' INT entries look up the decimal value, for example 3 gives
                                    ' "value3". HEX entries use unpadded lowercase hex, for
                                    ' example 16 gives "value0x10".
                                    Dim value As XmlElement = elem.Item("value" & intValue)
                                    If value Is Nothing Then
                                        strValue = ""
                                    Else
                                        strValue = value.InnerText
                                    End If
                                ElseIf ValueType = "HEX" Then
                                    Dim value As XmlElement = elem.Item("value0x" & intValue.ToString("x"))
                                    If value Is Nothing Then
                                        strValue = ""
                                    Else
                                        strValue = value.InnerText
                                    End If
                                Else
                                    ' Throws out of Read. Fields and rows filled before this tag
                                    ' stay set, and the summary rows are not added.
                                    Throw New ApplicationException("Unknown ValueType!")
                                End If

                                ' An unmatched value still adds a row with an empty string. An ID
                                ' of -1 marks the row as display-only.
                                _ExifProperties.Add(name, strValue, -1, clsExif.ExifDataType.Undefined)
                            End If
                        End If
                        'Ende auslesen des xml File
                End Select
            Next pImageProperty
            ' Summary rows come after the per-tag rows in the collection. The returned reference
            ' is the same _ExifProperties and is not needed here.
            GetExifProperties()
        Finally
            sem.Release()
        End Try
    End Sub

    ''' <summary>
    ''' PropertyItem has no public constructor, so item 0 serves as a template whose id, value, type
    ''' and length are overwritten. An image with no items gets a message box and no change.
    ''' </summary>
    Public Sub ClassSetProperty(ByRef Img As Image, PID As Integer, Data() As Byte, Type As clsExif.ExifDataType)
        Static sem As New Semaphore(1, ClsGlobal.gmaxThreadCount + 2)

        Try
            sem.WaitOne()
            ' Wenn keine Property s dann raus
            If Img.PropertyItems.GetUpperBound(0) < 0 Then MsgBox(ClsGlobal.GetLang("SAveBeforeAddingProp", "Speichern sie die Datei for dem hinzufügen von Exif-Daten", "general")) : Exit Sub


            ' Pictureproperties bilden
            Dim Prop As Imaging.PropertyItem = Img.PropertyItems(0)
            Prop.Id = PID
            Prop.Value = Data
            Prop.Type = Type
            ' Len must match Value. For example, GetBytes("abc") gives 4 bytes, counting the NUL.
            Prop.Len = Data.Length
            clsGrafics.SetImgPropertyItem(Img, Prop)
        Finally
            sem.Release()
        End Try
    End Sub
    ''' <summary>
    ''' Same steps as ClassSetProperty but Shared, with one semaphore across all callers.
    ''' </summary>
    Public Shared Sub SetProperty(ByRef Img As Image, PID As Integer, Data() As Byte, Type As clsExif.ExifDataType)
        Static sem As New Semaphore(1, ClsGlobal.gmaxThreadCount + 2)

        Try
            sem.WaitOne()
            ' Wenn keine Property s dann raus
            If Img.PropertyItems.GetUpperBound(0) < 0 Then MsgBox(ClsGlobal.GetLang("SAveBeforeAddingProp", "Speichern sie die Datei for dem hinzufügen von Exif-Daten", "general")) : Exit Sub
            ' Pictureproperties bilden
            Dim Prop As Imaging.PropertyItem = Img.PropertyItems(0)
            Prop.Id = PID
            Prop.Value = Data
            Prop.Type = Type
            Prop.Len = Data.Length
            clsGrafics.SetImgPropertyItem(Img, Prop)
        Finally
            sem.Release()
        End Try
    End Sub

    ''' <summary>
    ''' Returns False for a Nothing array, an empty array (upper bound -1) or any exception raised
    ''' while reading PropertyItems.
    ''' </summary>
    Public Shared Function ContainsProperties(image As Image) As Boolean
        Static sem As New Semaphore(1, ClsGlobal.gmaxThreadCount + 2)
        Try
            sem.WaitOne()
            Try
                If image.PropertyItems Is Nothing Then Return False
                If image.PropertyItems.GetUpperBound(0) > -1 Then Return True

                Return False
            Catch ex As Exception
                Return False
            End Try
        Finally
            sem.Release()
        End Try
    End Function

    ''' <summary>
    ''' Resets every typed field to "" or 0, so tags absent from the next image don't keep values
    ''' from the previous one.
    ''' </summary>
    Private Sub Clear()
        _make = ""
        _model = ""
        _userComment = ""
        _exposureTime = 0
        _aperture = 0
        _iso = 0
        _DateTimeTaken = ""
        _FocalLength = 0
        _ImageDescription = ""
        If _ExifProperties IsNot Nothing Then _ExifProperties.Clear()
    End Sub

    ''' <summary>
    ''' Labels come from GetLang with a key, a German default and a section.
    ''' </summary>
    Private Function GetExifProperties() As clsCol.clsColExif
        Static sem As New Semaphore(1, ClsGlobal.gmaxThreadCount + 2)
        Try
            sem.WaitOne()
            If _ExifProperties Is Nothing Then _ExifProperties = New clsCol.clsColExif

            With _ExifProperties
                Try
                    .Add(ClsGlobal.GetLang("DateTimeTaken", "Aufnahmedatum", "general"), DateTimeTaken, -1, clsExif.ExifDataType.Undefined)
                    .Add(ClsGlobal.GetLang("Make", "Hersteller", "general"), Make, -1, clsExif.ExifDataType.Undefined)
                    .Add(ClsGlobal.GetLang("Model", "Modell", "general"), Model, -1, clsExif.ExifDataType.Undefined)
                    ' These two rows carry their real tag id and the AsciiString type, unlike the
                    ' display rows with id -1.
                    .Add(ClsGlobal.GetLang("UserComment", "Kommentar", "general"), UserComment, ExifTag.UserComment, clsExif.ExifDataType.AsciiString)
                    .Add(ClsGlobal.GetLang("Description", "Beschreibung", "general"), ImageDescription, ExifTag.ImageDescription, clsExif.ExifDataType.AsciiString)

                    Dim strDiv As String
                    Dim intDiv As Integer
                    If ExposureTime = 0 Then
                        strDiv = ""
                    ElseIf ExposureTime < 1 Then
                        ' Assigning the Double to Integer rounds. For example, 0.004 gives 250 and
                        ' "1/250", and 0.3 gives 3.33, which rounds to 3 and shows "1/3".
                        intDiv = 1 / ExposureTime
                        strDiv = "1/" & intDiv
                    Else
                        ' For one second or more, "#####.#" drops a zero fraction. For example,
                        ' 2.5 shows "2.5" and 2 shows "2".
                        strDiv = ExposureTime.ToString("#####.#")
                    End If

                    .Add(ClsGlobal.GetLang("ExposureTime", "Belichtungszeit", "general"), strDiv, -1, clsExif.ExifDataType.Undefined)
                    ' "#0.0" shows 0 as "0.0". FocalLength's "####.0" shows 0 as ".0" and 50 as
                    ' "50.0".
                    .Add(ClsGlobal.GetLang("Aperture", "Blende", "general"), Aperture.ToString("#0.0"), -1, clsExif.ExifDataType.Undefined)
                    .Add(ClsGlobal.GetLang("ISO", "ISO", "general"), Iso.ToString, -1, clsExif.ExifDataType.Undefined)
                    .Add(ClsGlobal.GetLang("FocalLength", "Brennweite", "general"), FocalLength.ToString("####.0"), -1, clsExif.ExifDataType.Undefined)
                Catch ex As Exception
                    Try
                        ' Rows added before the failure stay in the collection. A failure while
                        ' logging is swallowed too.
                        ClsGlobal.gLog.WriteException(ex, Diagnostics.TraceEventType.Error, clsErrorHandling.MakeErrText(ex, "GetExifProperties", False))
                    Catch
                    End Try
                End Try
            End With
            Return _ExifProperties
        Finally
            sem.Release()
        End Try
    End Function


    ''' <summary>
    ''' Drops the last byte as the NUL terminator, then trims. The regex removes any character that
    ''' is not a word character, whitespace or punctuation. For example, "f/2.8 +1" keeps "/" and
    ''' "." but loses the "+" symbol. An empty array makes the count -1, which throws and returns
    ''' "".
    ''' </summary>
    Private Function GetAscii(bits() As Byte) As String
        If bits Is Nothing Then Return ""
        Try
            Dim s = System.Text.Encoding.UTF8.GetString(bits, 0, bits.Length - 1).Trim()
            Return Regex.Replace(s, "[^\w\s\p{P}]", "")
        Catch ex As Exception
            Return ""
        End Try
    End Function

    Private Function GetAscii32(bits() As Byte) As String
        Try
            ' Decodes as UTF-32 with a byte count one short of the array. A Nothing array throws
            ' here and returns "".
            Dim s = System.Text.Encoding.UTF32.GetString(bits, 0, bits.Length - 1).Trim()
            Return Regex.Replace(s, "[^\w\s\p{P}]", "")
        Catch ex As Exception
            Return ""
        End Try
    End Function

    Private Function GetRational(bits() As Byte) As Single
        Try
            ' Numerator and denominator are the first two signed 32-bit values in machine byte
            ' order. For example, 1 and 250 give 0.004. VB's "/" divides as Double, so a zero
            ' denominator gives Infinity or NaN rather than an exception. Fewer than 8 bytes give
            ' 0.
            Return Convert.ToSingle(BitConverter.ToInt32(bits, 0) / BitConverter.ToInt32(bits, 4))
        Catch ex As Exception
            Return 0
        End Try
    End Function

    Public Shared Function GetShort(bits() As Byte) As Integer
        Try
            ' Reads the first two bytes as unsigned 16-bit. Fewer than two bytes give 0.
            Return Convert.ToInt32(BitConverter.ToUInt16(bits, 0))
        Catch ex As Exception
            Return 0
        End Try
    End Function


    Private Function GetBoolean(bits() As Byte) As Boolean
        Try
            ' Any nonzero first 16-bit value gives True; fewer than two bytes give False.
            Return Convert.ToBoolean(BitConverter.ToInt16(bits, 0))
        Catch ex As Exception
            Return False
        End Try
    End Function


    Public Shared Function GetBytes(s As String) As Byte()
        ' The trailing NUL matches GetAscii, which drops the last byte when reading back.
        Dim bytes() As Byte = Encoding.UTF8.GetBytes(s & vbNullChar)
        Return bytes
    End Function

    Public Function ClassGetBytes(s As String) As Byte()
        Dim bytes() As Byte = Encoding.UTF8.GetBytes(s & vbNullChar)
        Return bytes
    End Function

    ''' <summary>
    ''' One Int32 per UTF-16 code unit. For example, "Ab" gives {65, 98}.
    ''' </summary>
    Public Shared Function GetArrInt32FromString(s As String) As Int32()
        Dim bytes() As Int32 = New Int32(s.Length - 1) {}
        For i As Int32 = 0 To s.Length - 1
            bytes(i) = AscW(s.Chars(i))
        Next
        Return bytes
    End Function

    Private Enum ExifCategory
        Thumbnail = &H1
    End Enum

    ''' <summary>
    ''' The tag ids that Read and Copy match.
    ''' </summary>
    Public Enum ExifTag As Integer
        Make = &H10F
        Model = &H110
        ImageDescription = &H10E

        ''' <summary>
        ''' Unicode encoded text (requires 8 byte boundaries)
        ''' </summary>
        ''' <remarks></remarks>
        UserComment = &H9286

        ExposureTime = &H829A
        Aperture = &H829D
        ExposureTimeApex = &H9201
        ApertureApex = &H9202
        Iso = &H8827
        ''' <summary>
        ''' Copy skips ThumbnailFormat and ThumbnailLength.
        ''' </summary>
        ThumbnailFormat = &H201
        ThumbnailLength = &H202
        ExifIDDateTimeTaken = &H9003
        FocalLength = &H920A
    End Enum

    ''' <summary>
    ''' One row of the collection that Read and GetExifProperties fill. An ID of -1, the default,
    ''' marks rows not tied to a single tag.
    ''' </summary>
    Public Class ExifProperty
        Public Name As String
        Public Value As String
        Public ID As Integer
        Public Type As ExifDataType
        Public Sub New(pName As String, pValue As String, Optional pID As Integer = -1, Optional pType As ExifDataType = clsExif.ExifDataType.Undefined)
            Name = pName
            Value = pValue
            ID = pID
            Type = pType
        End Sub
    End Class

    ''' <summary>
    ''' The numbering follows the TIFF/EXIF field type codes that PropertyItem.Type holds.
    ''' </summary>
    Public Enum ExifDataType As Int16
        UnsignedByte = 1
        AsciiString = 2
        UnsignedShort = 3
        UnsignedLong = 4
        UnsignedRational = 5
        SignedByte = 6
        Undefined = 7
        SignedShort = 8
        SignedLong = 9
        SignedRational = 10
        SingleFloat = 11
        DoubleFloat = 12
    End Enum
End Class
