''' <summary>
''' Reads and writes a block named Tr_RouteFile as a tree of MstsParameter objects, with one nested
''' class for each of the 31 child names it recognises. On input, readcontentfromstream peeks each
''' child token, passes the token and the stream to the matching field's ReadFromStream, and skips
''' whitespace before testing again for the end of the block. The Environment child runs the same
''' kind of loop over its twelve season-and-weather entries. Leaf classes each hold one or more
''' typed values and move them with the matching stream Read and Write pair. Output walks the fields
''' in a fixed order, so the output order never depends on the order the children were read in.
''' </summary>
Public Class MstsRouteFile : Inherits MstsParameter

    ''' <summary>
    ''' The string passed to MyBase.New is the block name. Each nested class below passes the exact
    ''' name that this class's Select Case matches, so a rename must change both places.
    ''' </summary>
    Public Sub New()
        MyBase.New("Tr_RouteFile")
    End Sub

    ''' <summary>
    ''' Returns True because the body is a sequence of named child blocks rather than bare values.
    ''' Only this class and MstsEnvironment return True; every leaf class returns False.
    ''' </summary>
    Public Overrides Function HasContent() As Boolean
        Return True
    End Function

    ''' <summary>
    ''' Parses children one at a time until IsAtEnd reports the close of this block's token.
    ''' Children may come in any order. A name that occurs twice is read into the same field object
    ''' a second time rather than into a new one.
    ''' </summary>
    Public Overrides Sub readcontentfromstream(ByVal stream As MstsStreamReader)
        Do Until stream.IsAtEnd(Me.Token)
            ' The token from PeekStart is handed on together with the stream, so each child's
            ' ReadFromStream starts from the token already identified here.
            Dim tok As MstsToken = stream.PeekStart
            Select Case tok.Name
                Case "RouteID"
                    ' Field objects are never replaced during parsing; reading fills the instance
                    ' created with this object.
                    Me.RouteId.ReadFromStream(tok, stream)
                Case "Name"
                    Me.RouteName.ReadFromStream(tok, stream)
                Case "Description"
                    Me.Description.ReadFromStream(tok, stream)
                Case "Graphic"
                    Me.Graphic.ReadFromStream(tok, stream)
                Case "LoadingScreen"
                    Me.LoadingScreen.ReadFromStream(tok, stream)
                Case "FileName"
                    Me.FileName.ReadFromStream(tok, stream)
                Case "Electrified"
                    Me.Electrified.ReadFromStream(tok, stream)
                Case "Mountains"
                    Me.Mountains.ReadFromStream(tok, stream)
                Case "OverheadWireHeight"
                    Me.OverheadWireHeight.ReadFromStream(tok, stream)
                Case "PassengerRuleSet"
                    Me.PassengerRuleSet.ReadFromStream(tok, stream)
                Case "FreightRuleSet"
                    Me.FreightRuleSet.ReadFromStream(tok, stream)
                Case "SignalSet"
                    Me.SignalSet.ReadFromStream(tok, stream)
                Case "GantrySet"
                    Me.GantrySet.ReadFromStream(tok, stream)
                Case "TrackGauge"
                    Me.TrackGauge.ReadFromStream(tok, stream)
                Case "Era"
                    Me.Era.ReadFromStream(tok, stream)
                Case "SpeedLimit"
                    Me.SpeedLimit.ReadFromStream(tok, stream)
                ' Environment is dispatched exactly like a leaf, but it is the one child whose own
                ' readcontentfromstream loops over nested entries.
                Case "Environment"
                    Me.Environment.ReadFromStream(tok, stream)
                Case "TerrainErrorScale"
                    Me.TerrainErrorScale.ReadFromStream(tok, stream)
                Case "RouteStart"
                    Me.RouteStart.ReadFromStream(tok, stream)
                ' Either or both milepost names may appear. Each has its own field, and nothing
                ' here makes one exclude the other.
                Case "MilepostUnitsMiles"
                    Me.MilepostUnitsMiles.ReadFromStream(tok, stream)
                Case "MilepostUnitsKilometers"
                    Me.MilepostUnitsKilometers.ReadFromStream(tok, stream)
                Case "MaxLineVoltage"
                    Me.MaxLineVoltage.ReadFromStream(tok, stream)
                Case "DefaultSignalSMS"
                    Me.DefaultSignalSMS.ReadFromStream(tok, stream)
                Case "DefaultCrossingSMS"
                    Me.DefaultCrossingSMS.ReadFromStream(tok, stream)
                Case "DefaultWaterTowerSMS"
                    Me.DefaultWaterTowerSMS.ReadFromStream(tok, stream)
                Case "DefaultCoalTowerSMS"
                    Me.DefaultCoalTowerSMS.ReadFromStream(tok, stream)
                Case "DefaultDieselTowerSMS"
                    Me.DefaultDieselTowerSMS.ReadFromStream(tok, stream)
                Case "TempRestrictedSpeed"
                    Me.TempRestrictedSpeed.ReadFromStream(tok, stream)
                Case "DerailScale"
                    Me.DerailScale.ReadFromStream(tok, stream)
                ' This case label must match the string given to the MstsTimetableTollerance base
                ' constructor character for character, or that block falls through to
                ' ParserUnexpectedChild.
                Case "TimetableTollerance"
                    Me.TimetableTollerance.ReadFromStream(tok, stream)
                Case "GravityScale"
                    Me.GravityScale.ReadFromStream(tok, stream)
                ' An unlisted name goes to ParserUnexpectedChild, and Exit Sub then leaves the
                ' loop. Any children after the unknown one, even recognised ones, are not
                ' dispatched by this method.
                Case Else
                    Me.ParserUnexpectedChild(tok, stream)
                    Exit Sub
            End Select
            ' Whitespace after each child is skipped before the loop tests IsAtEnd again, so both
            ' the end test and the next PeekStart begin past it.
            stream.SkipWhiteSpace()
        Loop
    End Sub

    ''' <summary>
    ''' Hands all 31 children to WriteToStream unconditionally, in the order the fields are
    ''' declared. A read-then-write pass therefore puts children into this sequence, and children
    ''' absent from the input are still written with the values they were constructed with. The same
    ''' indent goes to every child.
    ''' </summary>
    Public Overrides Sub WriteContentToStream(ByVal stream As MstsStreamWriter, ByVal indent As Byte)
        Me.RouteId.WriteToStream(stream, indent)
        Me.RouteName.WriteToStream(stream, indent)
        Me.Description.WriteToStream(stream, indent)
        Me.Graphic.WriteToStream(stream, indent)
        Me.LoadingScreen.WriteToStream(stream, indent)
        Me.FileName.WriteToStream(stream, indent)
        Me.Electrified.WriteToStream(stream, indent)
        Me.Mountains.WriteToStream(stream, indent)
        Me.OverheadWireHeight.WriteToStream(stream, indent)
        Me.PassengerRuleSet.WriteToStream(stream, indent)
        Me.FreightRuleSet.WriteToStream(stream, indent)
        Me.SignalSet.WriteToStream(stream, indent)
        Me.GantrySet.WriteToStream(stream, indent)
        Me.TrackGauge.WriteToStream(stream, indent)
        Me.Era.WriteToStream(stream, indent)
        Me.SpeedLimit.WriteToStream(stream, indent)
        ' Environment is written like any other child here; its own WriteContentToStream then
        ' decides which season entries to emit.
        Me.Environment.WriteToStream(stream, indent)
        Me.TerrainErrorScale.WriteToStream(stream, indent)
        Me.RouteStart.WriteToStream(stream, indent)
        ' Both milepost blocks are always written, even if the input held only one of them. Each
        ' block then emits its value only if that value is not null.
        Me.MilepostUnitsMiles.WriteToStream(stream, indent)
        Me.MilepostUnitsKilometers.WriteToStream(stream, indent)
        Me.MaxLineVoltage.WriteToStream(stream, indent)
        Me.DefaultSignalSMS.WriteToStream(stream, indent)
        Me.DefaultCrossingSMS.WriteToStream(stream, indent)
        Me.DefaultWaterTowerSMS.WriteToStream(stream, indent)
        Me.DefaultCoalTowerSMS.WriteToStream(stream, indent)
        Me.DefaultDieselTowerSMS.WriteToStream(stream, indent)
        Me.TempRestrictedSpeed.WriteToStream(stream, indent)
        Me.DerailScale.WriteToStream(stream, indent)
        Me.TimetableTollerance.WriteToStream(stream, indent)
        Me.GravityScale.WriteToStream(stream, indent)
    End Sub

    ''' <summary>
    ''' Holds one string value named Id. HasContent is False because the body is that inline value
    ''' rather than nested blocks.
    ''' </summary>
    Public Class MstsRouteID : Inherits MstsParameter

        Public Id As MstsString = New MstsString("Id", "")

        Public Sub New()
            MyBase.New("RouteID")
        End Sub
        ''' <summary>
        ''' False marks a block whose body is inline values. Every single-value class below returns
        ''' False for the same reason.
        ''' </summary>
        Public Overrides Function HasContent() As Boolean
            Return False
        End Function
        ''' <summary>
        ''' Reads and writes use the matching ReadString and WriteString pair on the same field, so
        ''' the block's single value moves the same way in both directions.
        ''' </summary>
        Public Overrides Sub readcontentfromstream(ByVal stream As MstsStreamReader)
            stream.ReadString(Me.Id)
        End Sub
        ''' <summary>
        ''' The indent argument goes unused because the value is written inline. Only the two
        ''' container classes pass indent on to their children.
        ''' </summary>
        Public Overrides Sub WriteContentToStream(ByVal stream As MstsStreamWriter, ByVal indent As Byte)
            stream.WriteString(Me.Id)
        End Sub
    End Class
    ''' <summary>
    ''' Inside this class, RouteName is the string value. The parent stores an instance of this
    ''' class in its own RouteName field and routes the Name token to it.
    ''' </summary>
    Public Class MstsName : Inherits MstsParameter

        Public RouteName As MstsString = New MstsString("Name", "")

        Public Sub New()
            MyBase.New("Name")
        End Sub
        Public Overrides Function HasContent() As Boolean
            Return False
        End Function
        Public Overrides Sub readcontentfromstream(ByVal stream As MstsStreamReader)
            stream.ReadString(Me.RouteName)
        End Sub
        Public Overrides Sub WriteContentToStream(ByVal stream As MstsStreamWriter, ByVal indent As Byte)
            stream.WriteString(Me.RouteName)
        End Sub
    End Class
    ''' <summary>
    ''' Same single-string shape as MstsRouteID. Here the Description field is the string itself,
    ''' while the parent's Description field is this whole block.
    ''' </summary>
    Public Class MstsDescription : Inherits MstsParameter

        Public Description As MstsString = New MstsString("Description", "")

        Public Sub New()
            MyBase.New("Description")
        End Sub
        Public Overrides Function HasContent() As Boolean
            Return False
        End Function
        Public Overrides Sub readcontentfromstream(ByVal stream As MstsStreamReader)
            stream.ReadString(Me.Description)
        End Sub
        Public Overrides Sub WriteContentToStream(ByVal stream As MstsStreamWriter, ByVal indent As Byte)
            stream.WriteString(Me.Description)
        End Sub
    End Class
    ''' <summary>
    ''' Structurally identical to MstsLoadingScreen: both store one string value named Image. They
    ''' differ only in the block name given to the base constructor, which is what the parent
    ''' matches on.
    ''' </summary>
    Public Class MstsGraphic : Inherits MstsParameter

        Public Image As MstsString = New MstsString("Image", "")

        Public Sub New()
            MyBase.New("Graphic")
        End Sub
        Public Overrides Function HasContent() As Boolean
            Return False
        End Function
        Public Overrides Sub readcontentfromstream(ByVal stream As MstsStreamReader)
            stream.ReadString(Me.Image)
        End Sub
        Public Overrides Sub WriteContentToStream(ByVal stream As MstsStreamWriter, ByVal indent As Byte)
            stream.WriteString(Me.Image)
        End Sub
    End Class
    ''' <summary>
    ''' Twin of MstsGraphic. Keeping it a separate class lets the parent hold both blocks as
    ''' independent fields with independent values.
    ''' </summary>
    Public Class MstsLoadingScreen : Inherits MstsParameter

        Public Image As MstsString = New MstsString("Image", "")

        Public Sub New()
            MyBase.New("LoadingScreen")
        End Sub
        Public Overrides Function HasContent() As Boolean
            Return False
        End Function
        Public Overrides Sub readcontentfromstream(ByVal stream As MstsStreamReader)
            stream.ReadString(Me.Image)
        End Sub
        Public Overrides Sub WriteContentToStream(ByVal stream As MstsStreamWriter, ByVal indent As Byte)
            stream.WriteString(Me.Image)
        End Sub
    End Class
    ''' <summary>
    ''' The class name is MstsFilename, but the block and value names are FileName. The parent's
    ''' case label must match the constructor string, not the class name.
    ''' </summary>
    Public Class MstsFilename : Inherits MstsParameter

        Public Filename As MstsString = New MstsString("FileName", "")

        Public Sub New()
            MyBase.New("FileName")
        End Sub
        Public Overrides Function HasContent() As Boolean
            Return False
        End Function
        Public Overrides Sub readcontentfromstream(ByVal stream As MstsStreamReader)
            stream.ReadString(Me.Filename)
        End Sub
        Public Overrides Sub WriteContentToStream(ByVal stream As MstsStreamWriter, ByVal indent As Byte)
            stream.WriteString(Me.Filename)
        End Sub
    End Class
    ''' <summary>
    ''' Stores one value named Flags, starting at 0UI, and uses the Dword reader and writer rather
    ''' than the Uint pair used by the rule-set blocks. Read and write must stay on the same pair
    ''' for the value to round-trip.
    ''' </summary>
    Public Class MstsElectrified : Inherits MstsParameter

        Public Flags As MstsDword = New MstsDword("Flags", 0UI)

        Public Sub New()
            MyBase.New("Electrified")
        End Sub
        Public Overrides Function HasContent() As Boolean
            Return False
        End Function
        Public Overrides Sub readcontentfromstream(ByVal stream As MstsStreamReader)
            stream.ReadDword(Me.Flags)
        End Sub
        Public Overrides Sub WriteContentToStream(ByVal stream As MstsStreamWriter, ByVal indent As Byte)
            stream.WriteDword(Me.Flags)
        End Sub
    End Class
    ''' <summary>
    ''' Same shape as MstsElectrified: one Dword named Flags, starting at 0UI and moved with
    ''' ReadDword and WriteDword.
    ''' </summary>
    Public Class MstsMountains : Inherits MstsParameter

        Public Flags As MstsDword = New MstsDword("Flags", 0UI)

        Public Sub New()
            MyBase.New("Mountains")
        End Sub
        Public Overrides Function HasContent() As Boolean
            Return False
        End Function
        Public Overrides Sub readcontentfromstream(ByVal stream As MstsStreamReader)
            stream.ReadDword(Me.Flags)
        End Sub
        Public Overrides Sub WriteContentToStream(ByVal stream As MstsStreamWriter, ByVal indent As Byte)
            stream.WriteDword(Me.Flags)
        End Sub
    End Class
    ''' <summary>
    ''' One float named Height, which stays 0.0F unless a read replaces it.
    ''' </summary>
    Public Class MstsOverheadWireHeight : Inherits MstsParameter

        Public Height As MstsFloat = New MstsFloat("Height", 0.0F)

        Public Sub New()
            MyBase.New("OverheadWireHeight")
        End Sub
        Public Overrides Function HasContent() As Boolean
            Return False
        End Function
        Public Overrides Sub readcontentfromstream(ByVal stream As MstsStreamReader)
            stream.ReadFloat(Me.Height)
        End Sub
        Public Overrides Sub WriteContentToStream(ByVal stream As MstsStreamWriter, ByVal indent As Byte)
            stream.WriteFloat(Me.Height)
        End Sub
    End Class
    ''' <summary>
    ''' One unsigned value named Set. MstsFreightRuleSet, MstsSignalSet and MstsGantrySet use the
    ''' same value name, so only the block name tells these four apart.
    ''' </summary>
    Public Class MstsPassengerRuleSet : Inherits MstsParameter

        Public RuleSet As MstsUint = New MstsUint("Set", 0UI)

        Public Sub New()
            MyBase.New("PassengerRuleSet")
        End Sub
        Public Overrides Function HasContent() As Boolean
            Return False
        End Function
        Public Overrides Sub readcontentfromstream(ByVal stream As MstsStreamReader)
            stream.ReadUint(Me.RuleSet)
        End Sub
        Public Overrides Sub WriteContentToStream(ByVal stream As MstsStreamWriter, ByVal indent As Byte)
            stream.WriteUint(Me.RuleSet)
        End Sub
    End Class
    ''' <summary>
    ''' Identical in shape to MstsPassengerRuleSet; only the block name differs.
    ''' </summary>
    Public Class MstsFreightRuleSet : Inherits MstsParameter

        Public RuleSet As MstsUint = New MstsUint("Set", 0UI)

        Public Sub New()
            MyBase.New("FreightRuleSet")
        End Sub
        Public Overrides Function HasContent() As Boolean
            Return False
        End Function
        Public Overrides Sub readcontentfromstream(ByVal stream As MstsStreamReader)
            stream.ReadUint(Me.RuleSet)
        End Sub
        Public Overrides Sub WriteContentToStream(ByVal stream As MstsStreamWriter, ByVal indent As Byte)
            stream.WriteUint(Me.RuleSet)
        End Sub
    End Class
    ''' <summary>
    ''' The field shares the name SignalSet with the parent's field, but here it is the MstsUint
    ''' value. From outside it is reached as SignalSet.SignalSet.
    ''' </summary>
    Public Class MstsSignalSet : Inherits MstsParameter

        Public SignalSet As MstsUint = New MstsUint("Set", 0UI)

        Public Sub New()
            MyBase.New("SignalSet")
        End Sub
        Public Overrides Function HasContent() As Boolean
            Return False
        End Function
        Public Overrides Sub readcontentfromstream(ByVal stream As MstsStreamReader)
            stream.ReadUint(Me.SignalSet)
        End Sub
        Public Overrides Sub WriteContentToStream(ByVal stream As MstsStreamWriter, ByVal indent As Byte)
            stream.WriteUint(Me.SignalSet)
        End Sub
    End Class
    ''' <summary>
    ''' Same naming pattern as MstsSignalSet: from the parent, the value is GantrySet.GantrySet.
    ''' </summary>
    Public Class MstsGantrySet : Inherits MstsParameter

        Public GantrySet As MstsUint = New MstsUint("Set", 0UI)

        Public Sub New()
            MyBase.New("GantrySet")
        End Sub
        Public Overrides Function HasContent() As Boolean
            Return False
        End Function
        Public Overrides Sub readcontentfromstream(ByVal stream As MstsStreamReader)
            stream.ReadUint(Me.GantrySet)
        End Sub
        Public Overrides Sub WriteContentToStream(ByVal stream As MstsStreamWriter, ByVal indent As Byte)
            stream.WriteUint(Me.GantrySet)
        End Sub
    End Class
    ''' <summary>
    ''' One unsigned value named Gauge, moved with ReadUint and WriteUint.
    ''' </summary>
    Public Class MstsTrackGauge : Inherits MstsParameter

        Public Gauge As MstsUint = New MstsUint("Gauge", 0UI)

        Public Sub New()
            MyBase.New("TrackGauge")
        End Sub
        Public Overrides Function HasContent() As Boolean
            Return False
        End Function
        Public Overrides Sub readcontentfromstream(ByVal stream As MstsStreamReader)
            stream.ReadUint(Me.Gauge)
        End Sub
        Public Overrides Sub WriteContentToStream(ByVal stream As MstsStreamWriter, ByVal indent As Byte)
            stream.WriteUint(Me.Gauge)
        End Sub
    End Class
    ''' <summary>
    ''' Inside this class, Me.Era is the MstsUint value, while the parent's Era field holds an
    ''' MstsEra. References therefore need the owning object to tell the two apart.
    ''' </summary>
    Public Class MstsEra : Inherits MstsParameter

        Public Era As MstsUint = New MstsUint("Era", 0UI)

        Public Sub New()
            MyBase.New("Era")
        End Sub
        Public Overrides Function HasContent() As Boolean
            Return False
        End Function
        Public Overrides Sub readcontentfromstream(ByVal stream As MstsStreamReader)
            stream.ReadUint(Me.Era)
        End Sub
        Public Overrides Sub WriteContentToStream(ByVal stream As MstsStreamWriter, ByVal indent As Byte)
            stream.WriteUint(Me.Era)
        End Sub
    End Class
    ''' <summary>
    ''' One float named Limit, starting at 0.0F.
    ''' </summary>
    Public Class MstsSpeedLimit : Inherits MstsParameter

        Public Limit As MstsFloat = New MstsFloat("Limit", 0.0F)

        Public Sub New()
            MyBase.New("SpeedLimit")
        End Sub
        Public Overrides Function HasContent() As Boolean
            Return False
        End Function
        Public Overrides Sub readcontentfromstream(ByVal stream As MstsStreamReader)
            stream.ReadFloat(Me.Limit)
        End Sub
        Public Overrides Sub WriteContentToStream(ByVal stream As MstsStreamWriter, ByVal indent As Byte)
            stream.WriteFloat(Me.Limit)
        End Sub
    End Class
    ''' <summary>
    ''' Container for twelve nested blocks, one for each season (Spring, Summer, Autumn, Winter)
    ''' paired with each weather case (Clear, Rain, Snow). Each holds a single EnvFile string.
    ''' Unlike the parent's children, each entry is written only when its value is present.
    ''' </summary>
    Public Class MstsEnvironment : Inherits MstsParameter

        ''' <summary>
        ''' The twelve nested classes differ only in the block name passed to MyBase.New. Each keeps
        ''' its own EnvFile, so every season and weather pairing can name a separate string.
        ''' </summary>
        Public Class MstsSpringClear : Inherits MstsParameter

            Public EnvFile As MstsString = New MstsString("EnvFile", "")

            Public Sub New()
                MyBase.New("SpringClear")
            End Sub
            Public Overrides Function HasContent() As Boolean
                Return False
            End Function
            ''' <summary>
            ''' ReadString is called unconditionally, unlike the milepost classes, so a value is
            ''' expected inside every season block that appears.
            ''' </summary>
            Public Overrides Sub readcontentfromstream(ByVal stream As MstsStreamReader)
                stream.ReadString(Me.EnvFile)
            End Sub
            Public Overrides Sub WriteContentToStream(ByVal stream As MstsStreamWriter, ByVal indent As Byte)
                stream.WriteString(Me.EnvFile)
            End Sub
        End Class
        ''' <summary>
        ''' Same one-string shape as MstsSpringClear. Its constructor name must match the SpringRain
        ''' case label in the Environment read loop.
        ''' </summary>
        Public Class MstsSpringRain : Inherits MstsParameter

            Public EnvFile As MstsString = New MstsString("EnvFile", "")

            Public Sub New()
                MyBase.New("SpringRain")
            End Sub
            Public Overrides Function HasContent() As Boolean
                Return False
            End Function
            Public Overrides Sub readcontentfromstream(ByVal stream As MstsStreamReader)
                stream.ReadString(Me.EnvFile)
            End Sub
            Public Overrides Sub WriteContentToStream(ByVal stream As MstsStreamWriter, ByVal indent As Byte)
                stream.WriteString(Me.EnvFile)
            End Sub
        End Class
        Public Class MstsSpringSnow : Inherits MstsParameter

            Public EnvFile As MstsString = New MstsString("EnvFile", "")

            Public Sub New()
                MyBase.New("SpringSnow")
            End Sub
            Public Overrides Function HasContent() As Boolean
                Return False
            End Function
            Public Overrides Sub readcontentfromstream(ByVal stream As MstsStreamReader)
                stream.ReadString(Me.EnvFile)
            End Sub
            Public Overrides Sub WriteContentToStream(ByVal stream As MstsStreamWriter, ByVal indent As Byte)
                stream.WriteString(Me.EnvFile)
            End Sub
        End Class
        ''' <summary>
        ''' Summer entries follow the same pattern; each class is reached only through the field of
        ''' the same name on MstsEnvironment.
        ''' </summary>
        Public Class MstsSummerClear : Inherits MstsParameter

            Public EnvFile As MstsString = New MstsString("EnvFile", "")

            Public Sub New()
                MyBase.New("SummerClear")
            End Sub
            Public Overrides Function HasContent() As Boolean
                Return False
            End Function
            Public Overrides Sub readcontentfromstream(ByVal stream As MstsStreamReader)
                stream.ReadString(Me.EnvFile)
            End Sub
            Public Overrides Sub WriteContentToStream(ByVal stream As MstsStreamWriter, ByVal indent As Byte)
                stream.WriteString(Me.EnvFile)
            End Sub
        End Class
        Public Class MstsSummerRain : Inherits MstsParameter

            Public EnvFile As MstsString = New MstsString("EnvFile", "")

            Public Sub New()
                MyBase.New("SummerRain")
            End Sub
            Public Overrides Function HasContent() As Boolean
                Return False
            End Function
            Public Overrides Sub readcontentfromstream(ByVal stream As MstsStreamReader)
                stream.ReadString(Me.EnvFile)
            End Sub
            Public Overrides Sub WriteContentToStream(ByVal stream As MstsStreamWriter, ByVal indent As Byte)
                stream.WriteString(Me.EnvFile)
            End Sub
        End Class
        Public Class MstsSummerSnow : Inherits MstsParameter

            Public EnvFile As MstsString = New MstsString("EnvFile", "")

            Public Sub New()
                MyBase.New("SummerSnow")
            End Sub
            Public Overrides Function HasContent() As Boolean
                Return False
            End Function
            Public Overrides Sub readcontentfromstream(ByVal stream As MstsStreamReader)
                stream.ReadString(Me.EnvFile)
            End Sub
            Public Overrides Sub WriteContentToStream(ByVal stream As MstsStreamWriter, ByVal indent As Byte)
                stream.WriteString(Me.EnvFile)
            End Sub
        End Class
        ''' <summary>
        ''' Autumn entries are read and written exactly like the spring and summer ones.
        ''' </summary>
        Public Class MstsAutumnClear : Inherits MstsParameter

            Public EnvFile As MstsString = New MstsString("EnvFile", "")

            Public Sub New()
                MyBase.New("AutumnClear")
            End Sub
            Public Overrides Function HasContent() As Boolean
                Return False
            End Function
            Public Overrides Sub readcontentfromstream(ByVal stream As MstsStreamReader)
                stream.ReadString(Me.EnvFile)
            End Sub
            Public Overrides Sub WriteContentToStream(ByVal stream As MstsStreamWriter, ByVal indent As Byte)
                stream.WriteString(Me.EnvFile)
            End Sub
        End Class
        Public Class MstsAutumnRain : Inherits MstsParameter

            Public EnvFile As MstsString = New MstsString("EnvFile", "")

            Public Sub New()
                MyBase.New("AutumnRain")
            End Sub
            Public Overrides Function HasContent() As Boolean
                Return False
            End Function
            Public Overrides Sub readcontentfromstream(ByVal stream As MstsStreamReader)
                stream.ReadString(Me.EnvFile)
            End Sub
            Public Overrides Sub WriteContentToStream(ByVal stream As MstsStreamWriter, ByVal indent As Byte)
                stream.WriteString(Me.EnvFile)
            End Sub
        End Class
        Public Class MstsAutumnSnow : Inherits MstsParameter

            Public EnvFile As MstsString = New MstsString("EnvFile", "")

            Public Sub New()
                MyBase.New("AutumnSnow")
            End Sub
            Public Overrides Function HasContent() As Boolean
                Return False
            End Function
            Public Overrides Sub readcontentfromstream(ByVal stream As MstsStreamReader)
                stream.ReadString(Me.EnvFile)
            End Sub
            Public Overrides Sub WriteContentToStream(ByVal stream As MstsStreamWriter, ByVal indent As Byte)
                stream.WriteString(Me.EnvFile)
            End Sub
        End Class
        ''' <summary>
        ''' Winter entries complete the twelve. Adding a new season or weather case takes a class, a
        ''' field, a case label and a write line together.
        ''' </summary>
        Public Class MstsWinterClear : Inherits MstsParameter

            Public EnvFile As MstsString = New MstsString("EnvFile", "")

            Public Sub New()
                MyBase.New("WinterClear")
            End Sub
            Public Overrides Function HasContent() As Boolean
                Return False
            End Function
            Public Overrides Sub readcontentfromstream(ByVal stream As MstsStreamReader)
                stream.ReadString(Me.EnvFile)
            End Sub
            Public Overrides Sub WriteContentToStream(ByVal stream As MstsStreamWriter, ByVal indent As Byte)
                stream.WriteString(Me.EnvFile)
            End Sub
        End Class
        Public Class MstsWinterRain : Inherits MstsParameter

            Public EnvFile As MstsString = New MstsString("EnvFile", "")

            Public Sub New()
                MyBase.New("WinterRain")
            End Sub
            Public Overrides Function HasContent() As Boolean
                Return False
            End Function
            Public Overrides Sub readcontentfromstream(ByVal stream As MstsStreamReader)
                stream.ReadString(Me.EnvFile)
            End Sub
            Public Overrides Sub WriteContentToStream(ByVal stream As MstsStreamWriter, ByVal indent As Byte)
                stream.WriteString(Me.EnvFile)
            End Sub
        End Class
        Public Class MstsWinterSnow : Inherits MstsParameter

            Public EnvFile As MstsString = New MstsString("EnvFile", "")

            Public Sub New()
                MyBase.New("WinterSnow")
            End Sub
            Public Overrides Function HasContent() As Boolean
                Return False
            End Function
            Public Overrides Sub readcontentfromstream(ByVal stream As MstsStreamReader)
                stream.ReadString(Me.EnvFile)
            End Sub
            Public Overrides Sub WriteContentToStream(ByVal stream As MstsStreamWriter, ByVal indent As Byte)
                stream.WriteString(Me.EnvFile)
            End Sub
        End Class

        'Для общего пользования
        Public SpringClear As MstsSpringClear = New MstsSpringClear
        ''' <summary>
        ''' These twelve fields, starting with SpringClear above, are created with the Environment
        ''' object and live as long as it does. The read loop fills whichever ones appear, and the
        ''' write method checks each EnvFile.
        ''' </summary>
        Public SpringRain As MstsSpringRain = New MstsSpringRain
        Public SpringSnow As MstsSpringSnow = New MstsSpringSnow
        Public SummerClear As MstsSummerClear = New MstsSummerClear
        Public SummerRain As MstsSummerRain = New MstsSummerRain
        Public SummerSnow As MstsSummerSnow = New MstsSummerSnow
        Public AutumnClear As MstsAutumnClear = New MstsAutumnClear
        Public AutumnRain As MstsAutumnRain = New MstsAutumnRain
        Public AutumnSnow As MstsAutumnSnow = New MstsAutumnSnow
        Public WinterClear As MstsWinterClear = New MstsWinterClear
        Public WinterRain As MstsWinterRain = New MstsWinterRain
        Public WinterSnow As MstsWinterSnow = New MstsWinterSnow

        Public Sub New()
            MyBase.New("Environment")
        End Sub

        ''' <summary>
        ''' True for the same reason as the outer class: the body is a list of nested blocks, not
        ''' inline values.
        ''' </summary>
        Public Overrides Function HasContent() As Boolean
            Return True

        End Function

        ''' <summary>
        ''' Same dispatch loop as the parent, limited to the twelve season names. An unknown name
        ''' goes to ParserUnexpectedChild and ends the loop early, so later entries in this block
        ''' are not read here.
        ''' </summary>
        Public Overrides Sub readcontentfromstream(ByVal stream As MstsStreamReader)
            Do Until stream.IsAtEnd(Me.Token)
                Dim tok As MstsToken = stream.PeekStart
                Select Case tok.Name
                    Case "SpringClear"
                        Me.SpringClear.ReadFromStream(tok, stream)
                    Case "SpringRain"
                        Me.SpringRain.ReadFromStream(tok, stream)
                    Case "SpringSnow"
                        Me.SpringSnow.ReadFromStream(tok, stream)
                    Case "SummerClear"
                        Me.SummerClear.ReadFromStream(tok, stream)
                    Case "SummerRain"
                        Me.SummerRain.ReadFromStream(tok, stream)
                    Case "SummerSnow"
                        Me.SummerSnow.ReadFromStream(tok, stream)
                    Case "AutumnClear"
                        Me.AutumnClear.ReadFromStream(tok, stream)
                    Case "AutumnRain"
                        Me.AutumnRain.ReadFromStream(tok, stream)
                    Case "AutumnSnow"
                        Me.AutumnSnow.ReadFromStream(tok, stream)
                    Case "WinterClear"
                        Me.WinterClear.ReadFromStream(tok, stream)
                    Case "WinterRain"
                        Me.WinterRain.ReadFromStream(tok, stream)
                    Case "WinterSnow"
                        Me.WinterSnow.ReadFromStream(tok, stream)
                    Case Else
                        Me.ParserUnexpectedChild(tok, stream)
                        Exit Sub
                End Select
                stream.SkipWhiteSpace()
            Loop
        End Sub

        ''' <summary>
        ''' Unlike the parent, which writes every child, this skips any entry whose EnvFile reports
        ''' IsNull. The output order is fixed: Spring, Summer, Autumn, Winter, each as Clear, Rain,
        ''' Snow, whatever order the entries were read in.
        ''' </summary>
        Public Overrides Sub WriteContentToStream(ByVal stream As MstsStreamWriter, ByVal indent As Byte)
            If Not Me.SpringClear.EnvFile.IsNull Then Me.SpringClear.WriteToStream(stream, indent)
            If Not Me.SpringRain.EnvFile.IsNull Then Me.SpringRain.WriteToStream(stream, indent)
            If Not Me.SpringSnow.EnvFile.IsNull Then Me.SpringSnow.WriteToStream(stream, indent)

            If Not Me.SummerClear.EnvFile.IsNull Then Me.SummerClear.WriteToStream(stream, indent)
            If Not Me.SummerRain.EnvFile.IsNull Then Me.SummerRain.WriteToStream(stream, indent)
            If Not Me.SummerSnow.EnvFile.IsNull Then Me.SummerSnow.WriteToStream(stream, indent)

            If Not Me.AutumnClear.EnvFile.IsNull Then Me.AutumnClear.WriteToStream(stream, indent)
            If Not Me.AutumnRain.EnvFile.IsNull Then Me.AutumnRain.WriteToStream(stream, indent)
            If Not Me.AutumnSnow.EnvFile.IsNull Then Me.AutumnSnow.WriteToStream(stream, indent)

            If Not Me.WinterClear.EnvFile.IsNull Then Me.WinterClear.WriteToStream(stream, indent)
            If Not Me.WinterRain.EnvFile.IsNull Then Me.WinterRain.WriteToStream(stream, indent)
            If Not Me.WinterSnow.EnvFile.IsNull Then Me.WinterSnow.WriteToStream(stream, indent)
        End Sub
    End Class
    ''' <summary>
    ''' One float named Scale. MstsDerailScale and MstsGravityScale use the same value name and the
    ''' same shape.
    ''' </summary>
    Public Class MstsTerrainErrorScale : Inherits MstsParameter

        Public Scale As MstsFloat = New MstsFloat("Scale", 0.0F)

        Public Sub New()
            MyBase.New("TerrainErrorScale")
        End Sub
        Public Overrides Function HasContent() As Boolean
            Return False
        End Function
        Public Overrides Sub readcontentfromstream(ByVal stream As MstsStreamReader)
            stream.ReadFloat(Me.Scale)
        End Sub
        Public Overrides Sub WriteContentToStream(ByVal stream As MstsStreamWriter, ByVal indent As Byte)
            stream.WriteFloat(Me.Scale)
        End Sub
    End Class
    ''' <summary>
    ''' Carries four values with no names in the stream: two signed tile numbers, then two float
    ''' offsets. They are read and written strictly by position.
    ''' </summary>
    Public Class MstsRouteStart : Inherits MstsParameter

        ''' <summary>
        ''' MstsSint lets the tile numbers be negative; X and Y within the tile are floats.
        ''' </summary>
        Public TileX As MstsSint = New MstsSint("TileX", 0)
        Public TileY As MstsSint = New MstsSint("TileY", 0)
        Public X As MstsFloat = New MstsFloat("X", 0.0F)
        Public Y As MstsFloat = New MstsFloat("Y", 0.0F)

        Public Sub New()
            MyBase.New("RouteStart")
        End Sub
        Public Overrides Function HasContent() As Boolean
            Return False
        End Function
        ''' <summary>
        ''' Reads TileX, TileY, X, Y in that order. Reordering these lines without the same change
        ''' in WriteContentToStream would swap values on every round trip.
        ''' </summary>
        Public Overrides Sub readcontentfromstream(ByVal stream As MstsStreamReader)
            stream.ReadSint(Me.TileX)
            stream.ReadSint(Me.TileY)
            stream.ReadFloat(Me.X)
            stream.ReadFloat(Me.Y)
        End Sub
        Public Overrides Sub WriteContentToStream(ByVal stream As MstsStreamWriter, ByVal indent As Byte)
            stream.WriteSint(Me.TileX)
            stream.WriteSint(Me.TileY)
            stream.WriteFloat(Me.X)
            stream.WriteFloat(Me.Y)
        End Sub
    End Class
    ''' <summary>
    ''' The body may hold one unsigned value or nothing at all, and both directions treat that value
    ''' as optional.
    ''' </summary>
    Public Class MstsMilepostUnitsMiles : Inherits MstsParameter

        ''' <summary>
        ''' Constructed with only a name. Whether it starts out null is decided by MstsUint, and the
        ''' write method relies on that through IsNull.
        ''' </summary>
        Public [Void] As MstsUint = New MstsUint("Void")

        Public Sub New()
            MyBase.New("MilepostUnitsMiles")
        End Sub
        Public Overrides Function HasContent() As Boolean
            Return False
        End Function
        Public Overrides Sub readcontentfromstream(ByVal stream As MstsStreamReader)
            ' Reads only if the block has not already ended, so an empty block leaves Void as
            ' constructed instead of trying to read a number that is not there.
            If Not stream.IsAtEnd(Me.Token) Then
                stream.ReadUint(Me.Void)
            End If
        End Sub
        Public Overrides Sub WriteContentToStream(ByVal stream As MstsStreamWriter, ByVal indent As Byte)
            ' When Void still reports IsNull, nothing is written inside the block, matching a
            ' block that was read with no value.
            If Not Me.Void.IsNull Then
                stream.WriteUint(Me.Void)
            End If
        End Sub
    End Class
    ''' <summary>
    ''' Same optional-value handling as MstsMilepostUnitsMiles; only the block name differs.
    ''' </summary>
    Public Class MstsMilepostUnitsKilometers : Inherits MstsParameter

        Public [Void] As MstsUint = New MstsUint("Void")

        Public Sub New()
            MyBase.New("MilepostUnitsKilometers")
        End Sub
        Public Overrides Function HasContent() As Boolean
            Return False
        End Function
        Public Overrides Sub readcontentfromstream(ByVal stream As MstsStreamReader)
            If Not stream.IsAtEnd(Me.Token) Then
                stream.ReadUint(Me.Void)
            End If
        End Sub
        Public Overrides Sub WriteContentToStream(ByVal stream As MstsStreamWriter, ByVal indent As Byte)
            If Not Me.Void.IsNull Then
                stream.WriteUint(Me.Void)
            End If
        End Sub
    End Class
    ''' <summary>
    ''' One float named Volts, 0.0F until a read sets it.
    ''' </summary>
    Public Class MstsMaxLineVoltage : Inherits MstsParameter

        Public Volts As MstsFloat = New MstsFloat("Volts", 0.0F)

        Public Sub New()
            MyBase.New("MaxLineVoltage")
        End Sub
        Public Overrides Function HasContent() As Boolean
            Return False
        End Function
        Public Overrides Sub readcontentfromstream(ByVal stream As MstsStreamReader)
            stream.ReadFloat(Me.Volts)
        End Sub
        Public Overrides Sub WriteContentToStream(ByVal stream As MstsStreamWriter, ByVal indent As Byte)
            stream.WriteFloat(Me.Volts)
        End Sub
    End Class
    ''' <summary>
    ''' First of five blocks that each hold one string named SMS. They differ only in block name,
    ''' and the parent writes all five whichever ones were read.
    ''' </summary>
    Public Class MstsDefaultSignalSMS : Inherits MstsParameter

        Public SMS As MstsString = New MstsString("SMS", "")

        Public Sub New()
            MyBase.New("DefaultSignalSMS")
        End Sub
        Public Overrides Function HasContent() As Boolean
            Return False
        End Function
        Public Overrides Sub readcontentfromstream(ByVal stream As MstsStreamReader)
            stream.ReadString(Me.SMS)
        End Sub
        Public Overrides Sub WriteContentToStream(ByVal stream As MstsStreamWriter, ByVal indent As Byte)
            stream.WriteString(Me.SMS)
        End Sub
    End Class
    Public Class MstsDefaultCrossingSMS : Inherits MstsParameter

        Public SMS As MstsString = New MstsString("SMS", "")

        Public Sub New()
            MyBase.New("DefaultCrossingSMS")
        End Sub
        Public Overrides Function HasContent() As Boolean
            Return False
        End Function
        Public Overrides Sub readcontentfromstream(ByVal stream As MstsStreamReader)
            stream.ReadString(Me.SMS)
        End Sub
        Public Overrides Sub WriteContentToStream(ByVal stream As MstsStreamWriter, ByVal indent As Byte)
            stream.WriteString(Me.SMS)
        End Sub
    End Class
    Public Class MstsDefaultWaterTowerSMS : Inherits MstsParameter

        Public SMS As MstsString = New MstsString("SMS", "")

        Public Sub New()
            MyBase.New("DefaultWaterTowerSMS")
        End Sub
        Public Overrides Function HasContent() As Boolean
            Return False
        End Function
        Public Overrides Sub readcontentfromstream(ByVal stream As MstsStreamReader)
            stream.ReadString(Me.SMS)
        End Sub
        Public Overrides Sub WriteContentToStream(ByVal stream As MstsStreamWriter, ByVal indent As Byte)
            stream.WriteString(Me.SMS)
        End Sub
    End Class
    ''' <summary>
    ''' Same shape as MstsDefaultSignalSMS; the parent keeps the five SMS blocks in separate fields,
    ''' so each keeps its own value.
    ''' </summary>
    Public Class MstsDefaultCoalTowerSMS : Inherits MstsParameter

        Public SMS As MstsString = New MstsString("SMS", "")

        Public Sub New()
            MyBase.New("DefaultCoalTowerSMS")
        End Sub
        Public Overrides Function HasContent() As Boolean
            Return False
        End Function
        Public Overrides Sub readcontentfromstream(ByVal stream As MstsStreamReader)
            stream.ReadString(Me.SMS)
        End Sub
        Public Overrides Sub WriteContentToStream(ByVal stream As MstsStreamWriter, ByVal indent As Byte)
            stream.WriteString(Me.SMS)
        End Sub
    End Class
    Public Class MstsDefaultDieselTowerSMS : Inherits MstsParameter

        Public SMS As MstsString = New MstsString("SMS", "")

        Public Sub New()
            MyBase.New("DefaultDieselTowerSMS")
        End Sub
        Public Overrides Function HasContent() As Boolean
            Return False
        End Function
        Public Overrides Sub readcontentfromstream(ByVal stream As MstsStreamReader)
            stream.ReadString(Me.SMS)
        End Sub
        Public Overrides Sub WriteContentToStream(ByVal stream As MstsStreamWriter, ByVal indent As Byte)
            stream.WriteString(Me.SMS)
        End Sub
    End Class
    ''' <summary>
    ''' One float named Speed, moved with ReadFloat and WriteFloat.
    ''' </summary>
    Public Class MstsTempRestrictedSpeed : Inherits MstsParameter

        Public Speed As MstsFloat = New MstsFloat("Speed", 0.0F)

        Public Sub New()
            MyBase.New("TempRestrictedSpeed")
        End Sub
        Public Overrides Function HasContent() As Boolean
            Return False
        End Function
        Public Overrides Sub readcontentfromstream(ByVal stream As MstsStreamReader)
            stream.ReadFloat(Me.Speed)
        End Sub
        Public Overrides Sub WriteContentToStream(ByVal stream As MstsStreamWriter, ByVal indent As Byte)
            stream.WriteFloat(Me.Speed)
        End Sub
    End Class
    ''' <summary>
    ''' Shares the float value name Scale with MstsTerrainErrorScale and MstsGravityScale; only the
    ''' block name differs.
    ''' </summary>
    Public Class MstsDerailScale : Inherits MstsParameter

        Public Scale As MstsFloat = New MstsFloat("Scale", 0.0F)

        Public Sub New()
            MyBase.New("DerailScale")
        End Sub
        Public Overrides Function HasContent() As Boolean
            Return False
        End Function
        Public Overrides Sub readcontentfromstream(ByVal stream As MstsStreamReader)
            stream.ReadFloat(Me.Scale)
        End Sub
        Public Overrides Sub WriteContentToStream(ByVal stream As MstsStreamWriter, ByVal indent As Byte)
            stream.WriteFloat(Me.Scale)
        End Sub
    End Class
    ''' <summary>
    ''' One float named Tolerance. The block name given to MyBase.New is used exactly as written,
    ''' both here and in the parent's case label.
    ''' </summary>
    Public Class MstsTimetableTollerance : Inherits MstsParameter

        Public Tolerance As MstsFloat = New MstsFloat("Tolerance", 0.0F)

        Public Sub New()
            MyBase.New("TimetableTollerance")
        End Sub
        Public Overrides Function HasContent() As Boolean
            Return False
        End Function
        Public Overrides Sub readcontentfromstream(ByVal stream As MstsStreamReader)
            stream.ReadFloat(Me.Tolerance)
        End Sub
        Public Overrides Sub WriteContentToStream(ByVal stream As MstsStreamWriter, ByVal indent As Byte)
            stream.WriteFloat(Me.Tolerance)
        End Sub
    End Class
    ''' <summary>
    ''' Last child the parent writes; same single-float shape as MstsDerailScale.
    ''' </summary>
    Public Class MstsGravityScale : Inherits MstsParameter

        Public Scale As MstsFloat = New MstsFloat("Scale", 0.0F)

        Public Sub New()
            MyBase.New("GravityScale")
        End Sub
        Public Overrides Function HasContent() As Boolean
            Return False
        End Function
        Public Overrides Sub readcontentfromstream(ByVal stream As MstsStreamReader)
            stream.ReadFloat(Me.Scale)
        End Sub
        Public Overrides Sub WriteContentToStream(ByVal stream As MstsStreamWriter, ByVal indent As Byte)
            stream.WriteFloat(Me.Scale)
        End Sub
    End Class
    'Элементы Parameter
    Public RouteId As MstsRouteID = New MstsRouteID
    ''' <summary>
    ''' Each of these fields pairs with one case label in readcontentfromstream and one
    ''' WriteToStream call, and the write calls follow this declaration order.
    ''' </summary>
    Public RouteName As MstsName = New MstsName
    Public Description As MstsDescription = New MstsDescription
    Public Graphic As MstsGraphic = New MstsGraphic
    Public LoadingScreen As MstsLoadingScreen = New MstsLoadingScreen
    Public FileName As MstsFilename = New MstsFilename
    Public Electrified As MstsElectrified = New MstsElectrified
    Public Mountains As MstsMountains = New MstsMountains
    Public OverheadWireHeight As MstsOverheadWireHeight = New MstsOverheadWireHeight
    Public PassengerRuleSet As MstsPassengerRuleSet = New MstsPassengerRuleSet
    Public FreightRuleSet As MstsFreightRuleSet = New MstsFreightRuleSet
    Public SignalSet As MstsSignalSet = New MstsSignalSet
    Public GantrySet As MstsGantrySet = New MstsGantrySet
    Public TrackGauge As MstsTrackGauge = New MstsTrackGauge
    Public Era As MstsEra = New MstsEra
    Public SpeedLimit As MstsSpeedLimit = New MstsSpeedLimit

    ''' <summary>
    ''' Environment is the only field here with its own nested children and with entries that may be
    ''' left out of the output.
    ''' </summary>
    Public Environment As MstsEnvironment = New MstsEnvironment

    Public TerrainErrorScale As MstsTerrainErrorScale = New MstsTerrainErrorScale
    Public RouteStart As MstsRouteStart = New MstsRouteStart
    ''' <summary>
    ''' Both milepost fields always exist, so which of them a file carries after writing is not
    ''' decided by this class.
    ''' </summary>
    Public MilepostUnitsMiles As MstsMilepostUnitsMiles = New MstsMilepostUnitsMiles
    Public MilepostUnitsKilometers As MstsMilepostUnitsKilometers = New MstsMilepostUnitsKilometers
    Public MaxLineVoltage As MstsMaxLineVoltage = New MstsMaxLineVoltage
    Public DefaultSignalSMS As MstsDefaultSignalSMS = New MstsDefaultSignalSMS
    Public DefaultCrossingSMS As MstsDefaultCrossingSMS = New MstsDefaultCrossingSMS
    Public DefaultWaterTowerSMS As MstsDefaultWaterTowerSMS = New MstsDefaultWaterTowerSMS
    Public DefaultCoalTowerSMS As MstsDefaultCoalTowerSMS = New MstsDefaultCoalTowerSMS
    Public DefaultDieselTowerSMS As MstsDefaultDieselTowerSMS = New MstsDefaultDieselTowerSMS
    Public TempRestrictedSpeed As MstsTempRestrictedSpeed = New MstsTempRestrictedSpeed
    Public DerailScale As MstsDerailScale = New MstsDerailScale
    Public TimetableTollerance As MstsTimetableTollerance = New MstsTimetableTollerance
    Public GravityScale As MstsGravityScale = New MstsGravityScale

End Class
