' Expands view XAML text before it is loaded. ReplaceForXaml first resolves VIEWERVERSION comment
' blocks against this assembly's version and applies caller-given replace pairs. It then
' repeatedly finds simonInclude elements and swaps each for a cached schema's XAML, or for a data
' configuration entry's last value when the name holds "DK:". The inserted text goes back through
' ReplaceForXaml, so nested includes and version tags are expanded too. Missing schemas are
' collected in a shared error list that callers read and clear. Two further regex methods
' substitute $|SimonDK:name|$ and [SDK:name] markers.
Imports System.Text.RegularExpressions
Imports PelnoVia
Public Class XamlReplacer
    Implements IXamlReplacer

    ''' <summary>
    ''' Read once per instance. It is the current version that every VIEWERVERSION tag is compared
    ''' against.
    ''' </summary>
    Private ReadOnly _Version As System.Version = modAssembly.GetAssemblyVersion()

    Private ReadOnly _Cache As clsCacheBase
    ''' <summary>
    ''' Messages accumulate across calls until ClearErrorMessages. GetErrorMessages hands out this
    ''' same list instance.
    ''' </summary>
    Private ReadOnly _ErrorMessages As New List(Of String)
    Public Sub New(cache As clsCacheBase)
        _Cache = cache
    End Sub
    ''' <summary>
    ''' The caller's replace pairs are applied once to the whole text, before any include is
    ''' expanded. Each include then carries its own pairs from its ReplaceTag attribute. maybeStatic
    ''' is only ever changed by the DK path, which sets it to 0.
    ''' </summary>
    Public Function ReplaceForXaml(inputS As String, ByRef maybeStatic As Integer, Optional replaceTagArray() As String = Nothing) As String Implements IXamlReplacer.ReplaceForXaml
        Dim rValue = inputS
        Try
            If rValue Is Nothing Then rValue = ""
            rValue = ReplaceVersionTagsInXamlWithRegex(rValue, Me._Version)
            If replaceTagArray IsNot Nothing AndAlso replaceTagArray.Length > 0 Then
                rValue = HandleReplaceTags(rValue, replaceTagArray)
            End If
            ' After each substitution the search restarts at the beginning, because replacing
            ' changes every later position. The loop ends only when no include tag is left.
            Dim pos = rValue.IndexOf("<SimonVis:simonInclude")
            While pos >= 0
                replaceTagArray = Nothing
                Dim replaceString = GetReplaceString(rValue, pos)
                Dim newSchemaString = ""

                'Check for ReplaceTag to handle all existing replace tags with on
                If replaceTagArray IsNot Nothing AndAlso replaceTagArray.Length > 0 Then
                    replaceString = HandleReplaceTags(replaceString, replaceTagArray)
                End If


                ' These pairs come from this include's own ReplaceTag attribute. They are handed
                ' to the schema expansion, so they change the included text, not the surrounding
                ' document.
                replaceTagArray = GetArrayOfReplaceTags(replaceString)

                ' The element starts with "<SimonVis", so the attribute can never be at index 0.
                ' Without IncludeSchema, newSchemaString stays empty and the element is simply
                ' removed.
                pos = replaceString.IndexOf("IncludeSchema=""")
                If pos > 0 Then
                    Dim schemaSName = GetSchemaName(replaceString, pos)
                    ' "DK:" anywhere in the name selects the data configuration path.
                    If schemaSName.Contains("DK:") Then
                        newSchemaString = HandleDKAsNewSchema(schemaSName, maybeStatic, replaceTagArray)
                    Else
                        newSchemaString = GetSchemaFromCache(schemaSName, maybeStatic, replaceTagArray)
                    End If
                End If
                ' String.Replace swaps every identical copy of this element text in the document,
                ' not only the one found at pos.
                rValue = rValue.Replace(replaceString, newSchemaString)
                pos = rValue.IndexOf("<SimonVis:simonInclude")
            End While
        Catch ex As Exception
            LogError(ex)
        End Try
        Return rValue
    End Function

    Public Function GetErrorMessages() As List(Of String) Implements IXamlReplacer.GetErrorMessages
        Return _ErrorMessages
    End Function

    Public Sub ClearErrorMessages() Implements IXamlReplacer.ClearErrorMessages
        _ErrorMessages.Clear()
    End Sub

    ''' <summary>
    ''' Replaces all existing Replace tags in the input string if the ReplaceTag is defined in the replaceTagArray
    ''' </summary>
    ''' <param name="newSchemaString"></param>
    ''' <param name="replaceTagArray"></param>
    ''' <returns></returns>
    Friend Function HandleReplaceTags(newSchemaString As String, replaceTagArray As String()) As String

        ' Whitespace-only input also comes back as an empty string.
        If String.IsNullOrWhiteSpace(newSchemaString) Then Return ""

        If replaceTagArray Is Nothing _
                    OrElse replaceTagArray.Length <= 0 Then
            Return newSchemaString
        End If

        ' The array holds search/replacement pairs at even and odd indices, applied in order, so
        ' later pairs see earlier results. A trailing unpaired entry is ignored. For example,
        ' {"A","B","C"} only turns A into B.
        For i = 1 To replaceTagArray.Length - 1 Step 2
            newSchemaString = newSchemaString.Replace(replaceTagArray(i - 1), replaceTagArray(i))
        Next
        Return newSchemaString

    End Function

    ''' <summary>
    ''' Returns the element text from startIndex to its end. If the first '&gt;' closes "/&gt;", the
    ''' element is self-closing. Otherwise the text runs to the next '&gt;' after it, which covers a
    ''' tag pair with no '&gt;' between, as in &lt;SimonVis:simonInclude
    ''' ...&gt;&lt;/SimonVis:simonInclude&gt;.
    ''' </summary>
    Friend Function GetReplaceString(returnValue As String, startIndex As Integer) As String
        If String.IsNullOrWhiteSpace(returnValue) OrElse startIndex < 0 OrElse startIndex >= returnValue.Length Then Return ""
        Dim pos = returnValue.IndexOf(">", startIndex + 1)
        If pos < 0 Then Return ""
        ' pos is at least startIndex + 1, so pos - 1 stays inside the string.
        If returnValue.Substring(pos - 1, 2) = "/>" Then
            Return returnValue.Substring(startIndex, pos - startIndex + 1)
        End If
        pos = returnValue.IndexOf(">", pos + 1)
        If pos < 0 Then Return ""
        Return returnValue.Substring(startIndex, pos - startIndex + 1)
    End Function

    ''' <summary>
    ''' The first cached entry whose sName equals the name exactly is used; String.Equals here is
    ''' ordinal and case-sensitive. Its XAML is expanded recursively with the include's pairs. When
    ''' nothing is found, the message is recorded and logged, and the include disappears.
    ''' </summary>
    Friend Function GetSchemaFromCache(schemaSName As String, ByRef maybeStatic As Integer, replaceTagArray() As String) As String
        If String.IsNullOrWhiteSpace(schemaSName) Then
            Return ""
        End If
        Dim foundSchema =
            _Cache.CachedSchemaXAML.FirstOrDefault(
                Function(x)
                    Return x.sName IsNot Nothing AndAlso x.sName.Equals(schemaSName)
                End Function)

        If foundSchema IsNot Nothing Then
            Return ReplaceForXaml(foundSchema.bXAML, maybeStatic, replaceTagArray)
        Else
            Dim msg = $"Schema {schemaSName} does not exist."
            _ErrorMessages.Add(msg)
            LogInfo(msg)
            Return ""
        End If
    End Function
    ''' <summary>
    ''' Reads the value of ReplaceTag="...", where 12 is the length of that prefix. The value must
    ''' contain at least one pipe. It is split on pipes and each part trimmed, so ReplaceTag="Pump1
    ''' | Pump2" yields {"Pump1","Pump2"}. A value without a pipe yields Nothing, meaning no
    ''' replacements.
    ''' </summary>
    Friend Function GetArrayOfReplaceTags(replaceString As String) As String()
        If replaceString Is Nothing Then Return Nothing
        Dim pos = replaceString.IndexOf("ReplaceTag=""")
        If pos > 0 Then
            Dim posEnd = replaceString.IndexOf("""", pos + 12)
            If posEnd < 0 Then Return Nothing
            Dim replaceTagString = replaceString.Substring(pos + 12, posEnd - pos - 12)
            If Not String.IsNullOrWhiteSpace(replaceTagString) AndAlso replaceTagString.Contains("|"c) Then
                ' The VB Split function keeps empty segments, so "a||b" gives three entries.
                Dim arrString = Split(replaceTagString, "|")

                Return arrString.Select(Function(tag)
                                            Return tag.Trim()
                                        End Function).ToArray()
            End If
        End If
        Return Nothing

    End Function
    ''' <summary>
    ''' For IncludeSchema="Main" starting at startIndex, the text between the opening quote and the
    ''' next quote, Main, is returned. Without a closing quote the result is empty.
    ''' </summary>
    Friend Function GetSchemaName(replaceString As String, startIndex As Integer) As String
        If String.IsNullOrWhiteSpace(replaceString) OrElse startIndex < 0 OrElse startIndex > replaceString.Length OrElse replaceString.Length < 15 Then Return ""
        'IncludeSchema="
        'is 15 characters
        Dim pos = replaceString.IndexOf("""", startIndex + 15)
        If pos < 0 Then Return ""
        Dim schemaName = replaceString.Substring(startIndex + 15, pos - startIndex - 15)
        Return schemaName

    End Function

    ''' <summary>
    ''' Every "DK:" occurrence is removed from the name. The entry's LastValue is then expanded
    ''' recursively as if it were schema XAML. A missing dictionary or entry yields an empty string,
    ''' which removes the include.
    ''' </summary>
    Friend Function HandleDKAsNewSchema(schemaSName As String, ByRef maybeStatic As Integer, replaceTagArray As String()) As String

        If String.IsNullOrWhiteSpace(schemaSName) Then
            Return ""
        End If

        maybeStatic = 0 'DK as schema name always is not static

        schemaSName = schemaSName.Replace("DK:", "")

        'If the original XAML file needs to replace a schema via DK this DK should be added to _Cache.NewDKCacheDictionary and the Cache should request this DK from server
        AddToDataKCollIfNotExists(schemaSName)

        Dim foundDK As clsDataKonfig = Nothing

        If _Cache.NewDKCacheDictionary Is Nothing Then
            Return ""
        End If

        If _Cache.NewDKCacheDictionary.TryGetValue(schemaSName, foundDK) Then
            Return ReplaceForXaml(foundDK.LastValue, maybeStatic, replaceTagArray)
        Else
            Return ""
        End If


    End Function

    ''' <summary>
    ''' For a known name, the existing entry is flagged with ToRefresh = 1. For an unknown name, a
    ''' temporary numeric entry with value "0" is created through AddTempDataKonfig and returned at
    ''' once, keeping the ToRefresh of 0 set there.
    ''' </summary>
    Friend Function AddToDataKCollIfNotExists(sName As String) As clsDataKonfig

        Dim foundDK As clsDataKonfig = Nothing

        Try

            If String.IsNullOrEmpty(sName) Then
                Return Nothing
            End If
            If Not _Cache.NewDKCacheDictionary.TryGetValue(sName, foundDK) Then
                foundDK = New clsDataKonfig
                If _
                    foundDK.ID > 0 Then
                    _Cache.DKCacheAdd(foundDK, False)
                Else
                    Dim neu = AddTempDataKonfig(sName, sName, "0", clsDataKonfig.DataKonfigTyp._Numeric)
                    Return neu
                End If
            End If
            foundDK.ToRefresh = 1

        Catch ex As Exception
            LogError(ex)
        End Try
        Return foundDK

    End Function

    ''' <summary>
    ''' Builds an entry with ID -999 and sets its value through the property that matches valtyp;
    ''' _Bool parses an Integer. A value that fails to parse, such as "abc" for _Numeric, is logged
    ''' and returns Nothing. In that case nothing is added, because DKCacheAdd comes after the
    ''' parsing.
    ''' </summary>
    Friend Function AddTempDataKonfig(
        Bez As String, sName As String, Value As String,
        Optional valtyp As clsDataKonfig.DataKonfigTyp = clsDataKonfig.DataKonfigTyp._String) _
    As clsDataKonfig

        Dim neu As New clsDataKonfig
        Try
            neu.bez = Bez
            neu.ID = -999
            neu.sName = sName
            neu.ToRefresh = 0
            neu.history = 0
            Select Case valtyp
                Case clsDataKonfig.DataKonfigTyp._Bool
                    neu.lastvaluebool(True, 1) = Integer.Parse(Value)
                    neu.valuetyp = clsDataKonfig.DataKonfigTyp._Bool
                Case clsDataKonfig.DataKonfigTyp._Integer
                    neu.lastvalueint(True, 1) = Long.Parse(Value)
                    neu.valuetyp = clsDataKonfig.DataKonfigTyp._Integer
                Case clsDataKonfig.DataKonfigTyp._String
                    neu.lastvaluetext(True, 1) = Value
                    neu.valuetyp = clsDataKonfig.DataKonfigTyp._String
                Case clsDataKonfig.DataKonfigTyp._Numeric
                    neu.lastvaluenumeric(True, 1) = Double.Parse(Value)
                    neu.valuetyp = clsDataKonfig.DataKonfigTyp._Numeric
                Case clsDataKonfig.DataKonfigTyp._DateTime
                    neu.lastvaluetext(True, 1) = Value
                    neu.valuetyp = clsDataKonfig.DataKonfigTyp._DateTime
                Case clsDataKonfig.DataKonfigTyp._String
                    neu.lastvaluetext(True, 1) = Value
                    neu.valuetyp = clsDataKonfig.DataKonfigTyp._String
            End Select
            _Cache.DKCacheAdd(neu, False)
        Catch ex As Exception
            LogError(ex)
            Return Nothing
        End Try
        Return neu

    End Function


    ''' <summary>
    ''' Replaces each $|SimonDK:name|$ with that entry's LastValue, or with the bare name when it is
    ''' not cached. Names may use letters, digits, underscore, space, #, $, %, @ and dots. For
    ''' example, "$|SimonDK:Temp1|$" becomes Temp1's value or "Temp1". Because rValue starts empty,
    ''' an exception returns "" rather than the input.
    ''' </summary>
    Public Function ReplaceSimonDKInXamlWithRegex(inputS As String) As String Implements IXamlReplacer.ReplaceSimonDKInXamlWithRegex
        Dim rValue = ""


        Try
            Dim regexFindSimonDK As New Regex("\$\|SimonDK:([_ A-Za-z0-9#$%@\.]+)\|\$")
            Dim matchDKEvaluator As MatchEvaluator = Function(match As Match)
                                                         If match.Groups.Count > 1 Then
                                                             Dim dkBez As String = match.Groups(1).Value
                                                             Dim foundDK As clsDataKonfig = Nothing
                                                             Dim checkForDKValue As String = dkBez
                                                             If _Cache.NewDKCacheDictionary.TryGetValue(dkBez, foundDK) Then
                                                                 checkForDKValue = foundDK.LastValue
                                                             End If
                                                             Return checkForDKValue
                                                         End If
                                                         Return "[@xNetViewerDkNotFound]"
                                                     End Function

            rValue = regexFindSimonDK.Replace(inputS, matchDKEvaluator)
        Catch ex As Exception
            LogError(ex)
        End Try


        Return rValue
    End Function

    Public Function ReplaceSDKInXamlWithRegex(inputS As String) As String Implements IXamlReplacer.ReplaceSDKInXamlWithRegex
        Dim rValue = ""

        Try

            Dim regexFindSDK As New Regex("\[SDK:([_ A-Za-z0-9#$%@\.]+)\]")
            Dim matchDKEvaluator As MatchEvaluator = Function(match As Match)
                                                         If match.Groups.Count > 1 Then
                                                             Dim dkName As String = match.Groups(1).Value
                                                             If _Cache.NewDKCacheDictionary.ContainsKey(dkName) Then
                                                                 Return $"[{dkName}]"
                                                             End If
                                                         End If
                                                         Return "[@xNetViewerDkNotFound]"
                                                     End Function

            rValue = regexFindSDK.Replace(inputS, matchDKEvaluator)

        Catch ex As Exception
            LogError(ex)
        End Try

        Return rValue

    End Function

    ''' <summary>
    ''' An exception here returns an empty string. ReplaceForXaml then continues on that empty text.
    ''' </summary>
    Public Function ReplaceVersionTagsInXamlWithRegex(inputS As String, currentVersion As Version) As String Implements IXamlReplacer.ReplaceVersionTagsInXamlWithRegex

        Dim rValue = ""

        Try

            'this regex will parse the followinge examples accordingly
            '    <!-- @VIEWERVERSION = 0.00.113b -->
            '    <!-- @VIEWERVERSION = 1.00 -->
            '    <!-- @VIEWERVERSION = 1.09! -->
            '    <!-- @VIEWERVERSION = 1.09! Some incompatability message here @VIEWERVERSION -->
            '    <!-- @VIEWERVERSION = 1 Some other container here <!-- @VIEWERVERSION ELSE -->Some other container here<!-- @VIEWERVERSION END -->
            '    <!-- @VIEWERVERSION = 1 
            'Some other container here
            '<!-- @VIEWERVERSION ELSE -->
            'Some other container here
            '<!-- @VIEWERVERSION END -->
            '    <!-- @VIEWERVERSION >= 0.0.1 --> Some other container here <!-- @VIEWERVERSION ELSE --> Some other container here <!-- @VIEWERVERSION END -->
            '    <!-- @VIEWERVERSION >1.0.1 --> Some other container here <!-- @VIEWERVERSION ELSE --> Some other container here <!-- @VIEWERVERSION END -->
            '    <!-- @VIEWERVERSION >=1.0.0! if false  --> Some other container here <!-- @VIEWERVERSION ELSE --> Some other container here<!-- @VIEWERVERSION END -->

            Dim regexFindVersion As New Regex("(\<\!--\s*\@VIEWERVERSION ([<>!=]=?)?\s*(\d+\.\d+(\.\d+)?)(!)?\s*(?:(?:(?!@VIEWERVERSION)[^\r\n>])*?-->)?((?:(?!<!--\s*@VIEWERVERSION)[\s\S])*?)(?:@VIEWERVERSION\s*-->(?<7>(?<8>(?:(?!<!--\s*@VIEWERVERSION)[\s\S])*?)<!--\s*@VIEWERVERSION\s+ELSE\s*-->)?|<!--\s*@VIEWERVERSION\s+END\s*-->|(?<7><!--\s*@VIEWERVERSION\s+ELSE\s*-->(?<8>(?:(?!<!--\s*@VIEWERVERSION)[\s\S])*?))<!--\s*@VIEWERVERSION\s+END\s*-->))")

            ' Groups: 2 operator, 3 version, 4 optional third component, 5 '!', 6 content up to
            ' "@VIEWERVERSION -->" or the ELSE or END marker, 7 optional else block, 8 else text.
            ' Two else forms: "... @VIEWERVERSION -->else<!-- @VIEWERVERSION ELSE -->" and
            ' "--> content <!-- @VIEWERVERSION ELSE -->else<!-- @VIEWERVERSION END -->"; 7 and 8 are
            ' numbered explicitly so both fill them. No group runs into another @VIEWERVERSION comment.
            Dim matchVersionEvaluator As MatchEvaluator = Function(match As Match)

                                                              Dim groups As GroupCollection = match.Groups
                                                              ' The pattern defines groups 1 to 8, so with group 0
                                                              ' the count is 9.
                                                              If groups.Count <> 9 Then Return "<!-- invalid group count when trying to match -->"

                                                              Dim compareOperator As String = groups.Item(2).Value
                                                              Dim versionString As String = groups.Item(3).Value
                                                              Dim thirdVersionPart As String = groups.Item(4).Value
                                                              Dim errorIndicator As String = groups.Item(5).Value
                                                              Dim content As String = groups.Item(6).Value
                                                              Dim elseBlock As String = groups.Item(7).Value
                                                              Dim elseContent As String = groups.Item(8).Value
                                                              ' Only the else text is trimmed. The main content
                                                              ' keeps its surrounding whitespace and line breaks.
                                                              If elseContent IsNot Nothing Then elseContent = elseContent.Trim()

                                                              Dim hasThirdVersionPart = Not String.IsNullOrWhiteSpace(thirdVersionPart)
                                                              Dim hasErrorIndicator = Not String.IsNullOrWhiteSpace(errorIndicator) AndAlso errorIndicator.Equals("!")
                                                              Dim hasElseContent = Not String.IsNullOrWhiteSpace(elseBlock)


                                                              ' parse version string
                                                              Dim requiredVersion As Version = Nothing
                                                              If Not Version.TryParse(versionString, requiredVersion) Then
                                                                  Return "<!-- invalid version string -->"
                                                              End If

                                                              ' A tag such as "1.09" compares two parts, and
                                                              ' "0.00.113b" compares three, because group 4 holds
                                                              ' ".113". Version.TryParse reads each part as an
                                                              ' integer, so "1.09" and "1.9" are the same version.
                                                              Dim significantVersionParts = 2
                                                              If hasThirdVersionPart Then
                                                                  significantVersionParts = 3
                                                              End If

                                                              ' A tag with no operator keeps GreaterOrEqual. An
                                                              ' operator text that GetVersionCompareOperator does
                                                              ' not map also keeps it.
                                                              Dim compareOp = VersionCompareOperator.GreaterOrEqual '(same as default if tag only contains '1.00' => GreaterOrEqual)
                                                              Dim optModel = GetVersionCompareOperator(compareOperator)
                                                              If optModel.HasValue Then
                                                                  compareOp = optModel.Value
                                                              End If

                                                              ' The order of outcomes is: a met condition returns
                                                              ' the content; an unmet one with "!" returns the
                                                              ' error panel even if an else block exists;
                                                              ' otherwise the else text is returned if there is
                                                              ' one; otherwise the whole block is removed.
                                                              If CheckVersions(currentVersion, requiredVersion, compareOp, significantVersionParts) Then
                                                                  Return content
                                                              Else
                                                                  If hasErrorIndicator Then
                                                                      'incompatible version
                                                                      Return CreateWrongVersionContainer(currentVersion, requiredVersion, compareOp)
                                                                  Else
                                                                      If hasElseContent Then
                                                                          Return elseContent
                                                                      Else
                                                                          Return ""
                                                                      End If
                                                                  End If
                                                              End If

                                                          End Function

            ' The evaluator runs for every match in the text, each resolved independently.
            rValue = regexFindVersion.Replace(inputS, matchVersionEvaluator)

        Catch ex As Exception
            LogError(ex)
        End Try

        Return rValue

    End Function

    ''' <summary>
    ''' True, if first version is compatible to the second
    ''' </summary>
    ''' <param name="v1"></param>
    ''' <param name="v2"></param>
    ''' <returns></returns>
    Friend Shared Function CheckVersions(v1 As System.Version, v2 As System.Version, op As VersionCompareOperator, significantParts As Integer) As Boolean

        ' An operator not listed here falls through to False, so the condition counts as not met.
        Select Case op
            Case VersionCompareOperator.Equal
                Return v1.IsEqualTo(v2, significantParts)
            Case VersionCompareOperator.NotEqual
                Return v1.IsNotEqualTo(v2, significantParts)
            Case VersionCompareOperator.Greater
                Return v1.IsGreaterThan(v2, significantParts)
            Case VersionCompareOperator.GreaterOrEqual
                Return v1.IsGreaterOrEqualThan(v2, significantParts)
            Case VersionCompareOperator.Less
                Return v1.IsLessThan(v2, significantParts)
            Case VersionCompareOperator.LessOrEqual
                Return v1.IsLessOrEqualThan(v2, significantParts)
        End Select

        Return False

    End Function

    ''' <summary>
    ''' Builds a bordered panel showing the operator text, the required version and the current
    ''' version. Versions print through Version.ToString, so a tag "1.09" shows as 1.9. The operator
    ''' text is the first string from GetVersionOperator, or empty when there is none.
    ''' </summary>
    Friend Shared Function CreateWrongVersionContainer(
        currentVersion As System.Version, requiredVersion As System.Version,
        Optional compareOperator As VersionCompareOperator = VersionCompareOperator.GreaterOrEqual) As String

        Dim optArr = compareOperator.GetVersionOperator()
        Dim opText = ""
        If optArr IsNot Nothing AndAlso optArr.Length > 0 Then
            opText = optArr(0)
        End If

        ' Doubled braces in the interpolated string produce the literal braces needed by the
        ' DynamicResource markup for the MahApps theme brushes.
        Dim wrongVersionContainer = $"<!-- autogenerated control -->
<Border
            Margin=""5""
            Background=""{{DynamicResource MahApps.Brushes.ThemeBackground}}""
            BorderBrush=""{{DynamicResource MahApps.Brushes.Accent}}""
            BorderThickness=""2""
            CornerRadius=""5"">
            <StackPanel HorizontalAlignment=""Center"" VerticalAlignment=""Center"">
                <TextBlock FontWeight=""bold"" Text=""Wrong version"" Foreground=""{{DynamicResource MahApps.Brushes.IdealForeground}}""/>
                <TextBlock Text=""Required: {opText}{requiredVersion}"" Foreground=""{{DynamicResource MahApps.Brushes.IdealForeground}}"" />
                <TextBlock Text=""Current: {currentVersion}"" Foreground=""{{DynamicResource MahApps.Brushes.IdealForeground}}"" />
            </StackPanel>
        </Border>"

        Return wrongVersionContainer

    End Function


End Class
