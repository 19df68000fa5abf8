Imports System.Security
Imports System.Text.RegularExpressions
Imports PelnoVia

Namespace Views

    ''' <summary>
    ''' Turns a schema's stored XAML into XAML that XamlReader can parse, with the tags and in the
    ''' order of 005's XamlReplacer: version tags, then the replace tags, then every
    ''' &lt;SimonVis:simonInclude IncludeSchema="name" ReplaceTag="a|b"/&gt; expanded the same way
    ''' (a cached schema, or with "DK:name" the XAML held by that data point); last
    ''' $|SimonDK:name|$ becomes the data point's current value and [SDK:name] the binding path [name].
    ''' </summary>
    Friend Class XamlTagResolver

        ''' <summary>
        ''' "&lt;!-- @VIEWERVERSION &gt;= 1.2 content @VIEWERVERSION --&gt;", optionally followed by
        ''' "else content&lt;!-- @VIEWERVERSION ELSE --&gt;". Groups: 2 operator, 3 version, 4 third
        ''' version part, 5 "!", 6 content, 7 else block, 8 else content.
        ''' </summary>
        Private Shared ReadOnly VersionTagRegex As New Regex("(\<\!--\s*\@VIEWERVERSION ([<>!=]=?)?(\d+\.\d+(\.\d+)?)(!)?\s*([\s\S]*?)@VIEWERVERSION\s*-->(([\S\s]*)<!-- @VIEWERVERSION ELSE -->)?)")
        ''' <summary>
        ''' The include tag up to "/&gt;", or up to the next '&gt;' after it (its closing tag).
        ''' </summary>
        Private Shared ReadOnly IncludeTagRegex As New Regex("<SimonVis:simonInclude[^>]*(/>|>[^>]*>)")
        Private Shared ReadOnly IncludeSchemaRegex As New Regex("IncludeSchema=""([^""]*)""")
        Private Shared ReadOnly ReplaceTagRegex As New Regex("ReplaceTag=""([^""]*)""")
        Private Shared ReadOnly SimonDKRegex As New Regex("\$\|SimonDK:([_ A-Za-z0-9#$%@\.]+)\|\$")
        Private Shared ReadOnly SDKRegex As New Regex("\[SDK:([_ A-Za-z0-9#$%@\.]+)\]")

        Private ReadOnly _Cache As clsCacheBase
        Private ReadOnly _ViewerVersion As Version = modAssembly.GetAssemblyVersion()

        Public Sub New(cache As clsCacheBase)
            _Cache = cache
        End Sub

        ''' <summary>
        ''' Why parts were left out, e.g. "Schema X does not exist."
        ''' </summary>
        Public ReadOnly Property Messages As New List(Of String)

        ''' <summary>
        ''' The data points whose value was included as XAML ("DK:name"); the result changes with them.
        ''' </summary>
        Public ReadOnly Property IncludedDataKonfigs As New List(Of clsDataKonfig)

        Public Function Resolve(xaml As String, replaceTags As String()) As String
            Dim result = Expand(xaml, replaceTags)
            result = SimonDKRegex.Replace(result, AddressOf SimonDKValue)
            Return SDKRegex.Replace(result, AddressOf SDKBindingPath)
        End Function

        Private Function Expand(xaml As String, replaceTags As String()) As String
            Dim result = VersionTagRegex.Replace(If(xaml, ""), AddressOf VersionTagContent)
            result = ApplyReplaceTags(result, replaceTags)
            Return IncludeTagRegex.Replace(result, AddressOf IncludeContent)
        End Function

        ''' <summary>
        ''' Pairs: {"A","B","C","D"} replaces A with B, then C with D; an unpaired last entry is ignored.
        ''' </summary>
        Private Shared Function ApplyReplaceTags(xaml As String, replaceTags As String()) As String
            If replaceTags Is Nothing Then Return xaml
            For i = 1 To replaceTags.Length - 1 Step 2
                xaml = xaml.Replace(replaceTags(i - 1), replaceTags(i))
            Next
            Return xaml
        End Function

        Private Function IncludeContent(tag As Match) As String
            Dim schemaName = IncludeSchemaRegex.Match(tag.Value).Groups(1).Value
            If String.IsNullOrWhiteSpace(schemaName) Then Return ""

            ' ReplaceTag="a | b" gives {"a","b"} and applies to the included XAML only.
            Dim replaceTagString = ReplaceTagRegex.Match(tag.Value).Groups(1).Value
            Dim replaceTags As String() = Nothing
            If replaceTagString.Contains("|"c) Then replaceTags = replaceTagString.Split("|"c).Select(Function(t) t.Trim()).ToArray()

            If schemaName.Contains("DK:") Then
                Dim dataKonfig As clsDataKonfig = Nothing
                Dim dataKonfigName = schemaName.Replace("DK:", "")
                If Not _Cache.NewDKCacheDictionary.TryGetValue(dataKonfigName, dataKonfig) Then
                    Messages.Add($"Data point {dataKonfigName} does not exist.")
                    Return ""
                End If
                IncludedDataKonfigs.Add(dataKonfig)
                Return Expand(dataKonfig.LastValue, replaceTags)
            End If

            Dim schema = _Cache.CachedSchemaXAML.FirstOrDefault(Function(s) s.sName IsNot Nothing AndAlso s.sName.Equals(schemaName))
            If schema Is Nothing Then
                Messages.Add($"Schema {schemaName} does not exist.")
                Return ""
            End If
            Return Expand(schema.bXAML, replaceTags)
        End Function

        ''' <summary>
        ''' The content when the viewer version passes the check (default operator &gt;=, two version
        ''' parts unless the tag gives three); otherwise a "wrong version" box when the tag ends in
        ''' "!", else the else content, else nothing.
        ''' </summary>
        Private Function VersionTagContent(tag As Match) As String
            Dim requiredVersion As Version = Nothing
            If Not Version.TryParse(tag.Groups(3).Value, requiredVersion) Then Return "<!-- invalid version string -->"

            Dim significantParts = If(tag.Groups(4).Success, 3, 2)
            Dim compareOperator = If(VersionCompareOperatorStringExtension.GetVersionCompareOperator(tag.Groups(2).Value), VersionCompareOperator.GreaterOrEqual)

            If IsVersionAccepted(_ViewerVersion, requiredVersion, compareOperator, significantParts) Then Return tag.Groups(6).Value
            If tag.Groups(5).Value = "!" Then Return WrongVersionBox(requiredVersion, compareOperator)
            If tag.Groups(7).Success Then Return tag.Groups(8).Value.Trim()
            Return ""
        End Function

        Private Shared Function IsVersionAccepted(current As Version, required As Version, compareOperator As VersionCompareOperator, significantParts As Integer) As Boolean
            Select Case compareOperator
                Case VersionCompareOperator.Equal
                    Return current.IsEqualTo(required, significantParts)
                Case VersionCompareOperator.NotEqual
                    Return current.IsNotEqualTo(required, significantParts)
                Case VersionCompareOperator.Greater
                    Return current.IsGreaterThan(required, significantParts)
                Case VersionCompareOperator.GreaterOrEqual
                    Return current.IsGreaterOrEqualThan(required, significantParts)
                Case VersionCompareOperator.Less
                    Return current.IsLessThan(required, significantParts)
                Case VersionCompareOperator.LessOrEqual
                    Return current.IsLessOrEqualThan(required, significantParts)
            End Select
            Return False
        End Function

        Private Function WrongVersionBox(requiredVersion As Version, compareOperator As VersionCompareOperator) As String
            Dim operatorText = compareOperator.GetVersionOperator().FirstOrDefault()
            Dim required = SecurityElement.Escape($"{operatorText}{requiredVersion}")
            Return $"<Border Margin=""5"" BorderBrush=""Red"" BorderThickness=""2"" CornerRadius=""5"">
    <StackPanel HorizontalAlignment=""Center"" VerticalAlignment=""Center"">
        <TextBlock FontWeight=""Bold"" Text=""Wrong version"" />
        <TextBlock Text=""Required: {required}"" />
        <TextBlock Text=""Current: {_ViewerVersion}"" />
    </StackPanel>
</Border>"
        End Function

        ''' <summary>
        ''' The data point's value, or its name when the cache does not have it.
        ''' </summary>
        Private Function SimonDKValue(tag As Match) As String
            Dim dataKonfig As clsDataKonfig = Nothing
            If _Cache.NewDKCacheDictionary.TryGetValue(tag.Groups(1).Value, dataKonfig) Then Return dataKonfig.LastValue
            Return tag.Groups(1).Value
        End Function

        ''' <summary>
        ''' "[name]" for a known data point, which binds against the cache's data point dictionary;
        ''' unknown names bind to "[@xNetViewerDkNotFound]".
        ''' </summary>
        Private Function SDKBindingPath(tag As Match) As String
            If _Cache.NewDKCacheDictionary.ContainsKey(tag.Groups(1).Value) Then Return $"[{tag.Groups(1).Value}]"
            Return "[@xNetViewerDkNotFound]"
        End Function

    End Class

End Namespace
