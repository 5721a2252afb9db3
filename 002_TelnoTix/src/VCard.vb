''' <summary>Reading and writing vCard 4.0 contact files. <c>ContactList</c> keeps an address book as Contacts in a folder, one vCard file per <see cref="Contact"/>; each vCard is a small text file where every property (such as the person's name, a phone number, the birthday, or whether the address is work or home) sits on a line as a name, optional parameters, and a value.</summary>
Public Module VCard

    ''' <summary>The product identifier written on export.</summary>
    Public Const ProductId As String = "-//Zenratro//ContactList//EN"

    ''' <summary>Read every vCard in one file. An empty path or a missing file comes back as no cards.</summary>
    Public Function ReadFile(FullPath As String) As List(Of Contact)
        ' File.ReadAllText still honours a byte order mark, and with no mark it reads the file as
        ' UTF-8.
        If String.IsNullOrEmpty(FullPath) OrElse IO.File.Exists(FullPath) = False Then Return New List(Of Contact)
        Return Parse(IO.File.ReadAllText(FullPath, System.Text.Encoding.UTF8))
    End Function

    ''' <summary>Read the vCards found in the text of a file. Each <c>BEGIN:VCARD</c> to <c>END:VCARD</c> block becomes one <see cref="Contact"/>.</summary>
    Public Function Parse(Text As String) As List(Of Contact)
        Dim Cards As New List(Of Contact)
        If String.IsNullOrWhiteSpace(Text) Then Return Cards
        Dim Lines As List(Of String) = Unfolded(Text)
        Dim Card As Contact = Nothing
        Dim Version As String = ""
        For LineIndex As Integer = 0 To Lines.Count - 1
            Dim Line As String = Lines(LineIndex)
            ' Blank lines between cards or properties are skipped.
            If Line.Trim() = "" Then Continue For
            Dim Name As String = ""
            Dim Parameters As String = ""
            Dim Value As String = ""
            If Split(Line, Name, Parameters, Value) = False Then Continue For
            Select Case Name.ToUpperInvariant
                Case "BEGIN"
                    If Value.Trim().Equals("VCARD", StringComparison.OrdinalIgnoreCase) Then
                        ' A second BEGIN before END replaces the open card, and the open card is
                        ' never added. A card with no END by the end of the text is not returned.
                        Card = New Contact()
                        ' Version is reset so a card that has no VERSION line does not inherit the
                        ' level of the card before it.
                        Version = ""
                    End If
                Case "END"
                    If Card IsNot Nothing AndAlso Value.Trim().Equals("VCARD", StringComparison.OrdinalIgnoreCase) Then
                        Card.ReadFrom = Version
                        Cards.Add(Card)
                        Card = Nothing
                    End If
                Case "VERSION"
                    Version = Value.Trim()   ' each card says which vCard level it speaks
                Case Else
                    ' Properties outside a BEGIN and END block are ignored.
                    If Card Is Nothing Then Continue For
                    Dim Params As Dictionary(Of String, List(Of String)) = ParsedParameters(Parameters)
                    ' a value older files wrapped for the page width carries its next line too
                    If Has(Params, "ENCODING", "QUOTED-PRINTABLE") Then
                        ' Advancing LineIndex here means the For loop skips the lines already
                        ' joined on. A trailing "=" is a soft break, so it is dropped before the
                        ' next line is added. This runs after unfolding, so each joined line is
                        ' already a whole content line.
                        Do While Value.EndsWith("=") AndAlso LineIndex + 1 < Lines.Count
                            LineIndex += 1
                            Value = Value.Substring(0, Value.Length - 1) & Lines(LineIndex)
                        Loop
                        Value = QuotedPrintable(Value, Charset(Params))   ' undo the encoding so the value reads as the person typed it
                    End If
                    ' An error while reading one property is swallowed so the rest of the card is
                    ' still read. That property may be left unset.
                    Try
                        Taken(Card, Name, Parameters, Params, Value, Version)
                    Catch Ex As Exception
                    End Try
            End Select
        Next
        Return Cards
    End Function

    ''' <summary>Join lines that are split by folding: a line starting with a space or tab continues the line before. Line breaks are accepted in any style.</summary>
    Private Function Unfolded(Text As String) As List(Of String)
        Dim Lines As New List(Of String)
        ' CRLF is replaced before lone CR, so a CRLF becomes one break, not two.
        For Each Line As String In Text.Replace(vbCrLf, vbLf).Replace(vbCr, vbLf).Split(vbLf(0))
            ' Only the first space or tab of a continuation line is removed; the rest of its text
            ' is kept. The first line is never treated as a continuation.
            If Lines.Count > 0 AndAlso Line.Length > 0 AndAlso (Line(0) = " "c OrElse Line(0) = vbTab(0)) Then
                Lines(Lines.Count - 1) &= Line.Substring(1)
            Else
                Lines.Add(Line)
            End If
        Next
        Return Lines
    End Function

    ''' <summary>Split a content line into its property name, parameter list, and value. The name and parameters come before the colon; the value is everything after it.</summary>
    Private Function Split(Line As String, ByRef Name As String, ByRef Parameters As String, ByRef Value As String) As Boolean
        Dim InsideQuote As Boolean = False
        Dim Colon As Integer = -1
        For Index As Integer = 0 To Line.Length - 1
            If Line(Index) = """"c Then InsideQuote = Not InsideQuote
            ' the property name cannot contain a quote, so a quote marks quoted text within a parameter value
            ' and a colon inside such quoted text does not end the name
            If Line(Index) = ":"c AndAlso InsideQuote = False Then
                Colon = Index
                Exit For
            End If
        Next
        ' A line with no unquoted colon is not a content line and is skipped.
        If Colon < 0 Then Return False
        Dim NameAndParameters As String = Line.Substring(0, Colon)
        Value = Line.Substring(Colon + 1)
        Dim SemicolonAt As Integer = NameAndParameters.IndexOf(";"c)
        If SemicolonAt < 0 Then
            Name = NameAndParameters
            Parameters = ""
        Else
            Name = NameAndParameters.Substring(0, SemicolonAt)
            Parameters = NameAndParameters.Substring(SemicolonAt + 1)
        End If
        ' a group prefix, as in ITEM1.TEL, is dropped from the name
        Dim DotAt As Integer = Name.IndexOf("."c)
        ' Only the text up to the first dot is dropped.
        If DotAt >= 0 Then Name = Name.Substring(DotAt + 1)
        Name = Name.Trim().ToUpperInvariant()
        Return Name <> ""
    End Function

    ''' <summary>Read a list of parameters, such as <c>HOME;PREF=1</c>, into name-to-values pairs. A parameter with no name is read as a TYPE value.</summary>
    Private Function ParsedParameters(Parameters As String) As Dictionary(Of String, List(Of String))
        Dim Result As New Dictionary(Of String, List(Of String))(StringComparer.OrdinalIgnoreCase)
        For Each Parameter As String In SplitOutsideQuotes(Parameters, ";"c)
            If Parameter.Trim() = "" Then Continue For
            Dim EqualsAt As Integer = Parameter.IndexOf("="c)
            Dim Name As String
            Dim ValueText As String
            ' A bare parameter is treated as a TYPE value. For example, "HOME;VOICE" gives TYPE =
            ' HOME, VOICE.
            If EqualsAt < 0 Then
                Name = "TYPE"
                ValueText = Parameter
            Else
                Name = Parameter.Substring(0, EqualsAt).Trim()
                ValueText = Parameter.Substring(EqualsAt + 1)
            End If
            ' A parameter named more than once adds to the same list, with names matched without
            ' regard to case.
            If Result.ContainsKey(Name) = False Then Result(Name) = New List(Of String)
            For Each Value As String In SplitOutsideQuotes(ValueText, ","c)
                ' Quotes are stripped and empty values are dropped. A parameter written as "NAME="
                ' still leaves its key with an empty list.
                Dim Clean As String = Value.Trim().Trim(""""c)
                If Clean <> "" Then Result(Name).Add(Clean)
            Next
        Next
        Return Result
    End Function

    ''' <summary>Split <paramref name="Text"/> at each <paramref name="Separator"/> that is not inside quotation marks.</summary>
    Private Function SplitOutsideQuotes(Text As String, Separator As Char) As List(Of String)
        Dim Result As New List(Of String)
        Dim Current As New System.Text.StringBuilder()
        Dim InsideQuote As Boolean = False
        For Each Letter As Char In If(Text, "")
            If Letter = """"c Then InsideQuote = Not InsideQuote
            If Letter = Separator AndAlso InsideQuote = False Then
                Result.Add(Current.ToString())
                Current.Clear()
            Else
                Current.Append(Letter)
            End If
        Next
        ' The last piece is always added, so empty text gives one empty piece. ParsedParameters
        ' skips that empty piece.
        Result.Add(Current.ToString())
        Return Result
    End Function

    ''' <summary>True if the parameter has the given value.</summary>
    Private Function Has(Params As Dictionary(Of String, List(Of String)), Key As String, Value As String) As Boolean
        Dim Values As List(Of String) = Nothing
        If Params.TryGetValue(Key, Values) = False Then Return False
        Return Values.Any(Function(V) V.Equals(Value, StringComparison.OrdinalIgnoreCase))
    End Function

    ''' <summary>The first value of a parameter, or an empty string if it is not there.</summary>
    Private Function ParamValue(Params As Dictionary(Of String, List(Of String)), Key As String) As String
        Dim Values As List(Of String) = Nothing
        If Params.TryGetValue(Key, Values) = False OrElse Values.Count = 0 Then Return ""
        Return Values(0)
    End Function

    Private Function Charset(Params As Dictionary(Of String, List(Of String))) As System.Text.Encoding
        Try
            Dim Named As String = ParamValue(Params, "CHARSET")
            ' A charset name the runtime cannot supply throws here, and the value is then read as
            ' UTF-8.
            If Named <> "" Then Return System.Text.Encoding.GetEncoding(Named)
        Catch Ex As Exception
        End Try
        Return System.Text.Encoding.UTF8
    End Function

    ''' <summary>Turn text written in Quoted-Printable back to its own characters, reading the letter pairs after each "=" as hex and then reading all those bytes as characters in <paramref name="Using_"/>.</summary>
    Private Function QuotedPrintable(Value As String, Using_ As System.Text.Encoding) As String
        Dim Bytes As New List(Of Byte)
        Dim at As Integer = 0
        Do While at < Value.Length
            Dim letter As Char = Value(at)
            Dim code As Integer
            ' "=" must be followed by two hex characters for it to count as an escape. At the end
            ' of the value, or before non-hex text, it is kept as a literal "=". Two hex digits
            ' are at most 255, so CByte cannot overflow.
            If letter = "="c AndAlso at + 2 <= Value.Length - 1 AndAlso Integer.TryParse(Value.Substring(at + 1, 2), Globalization.NumberStyles.HexNumber, Globalization.CultureInfo.InvariantCulture, code) Then
                Bytes.Add(CByte(code))
                at += 3
            Else
                ' Plain characters are encoded in the same charset, so the bytes they make and the
                ' escaped bytes decode together. For example, "Caf=C3=A9" in UTF-8 gives "Café".
                Bytes.AddRange(Using_.GetBytes(letter.ToString()))
                at += 1
            End If
        Loop
        Return Using_.GetString(Bytes.ToArray())
    End Function

    ''' <summary>Take the backslash escaping off a value: a backslash before a comma, semicolon, or backslash is that character, and <c>\n</c> is a line break.</summary>
    Private Function Unescaped(Value As String) As String
        If Value Is Nothing OrElse Value.IndexOf("\"c) < 0 Then Return If(Value, "")
        Dim Result As New System.Text.StringBuilder()
        Dim at As Integer = 0
        Do While at < Value.Length
            Dim letter As Char = Value(at)
            ' A backslash at the very end is kept as it is. An unknown escape such as "\x" gives
            ' just the second character.
            If letter = "\"c AndAlso at + 1 < Value.Length Then
                Dim escaped As Char = Value(at + 1)
                If escaped = "N"c OrElse escaped = "n"c Then
                    Result.Append(vbCrLf)
                Else
                    Result.Append(escaped)
                End If
                at += 2
            Else
                Result.Append(letter)
                at += 1
            End If
        Loop
        Return Result.ToString()
    End Function

    ''' <summary>Split a value that is made of parts on a semicolon or comma, not splitting where it is escaped.</summary>
    Private Function Pieces(Value As String, Separator As Char) As List(Of String)
        Dim Result As New List(Of String)
        Dim Part As New System.Text.StringBuilder()
        Dim at As Integer = 0
        Do While at < Value.Length
            Dim letter As Char = Value(at)
            ' An escape pair is copied whole so an escaped separator does not split the value.
            ' Each piece is unescaped only once it is cut. For example, "Doe;John\;Jr" gives "Doe"
            ' and "John;Jr". An empty value still gives one empty piece.
            If letter = "\"c AndAlso at + 1 < Value.Length Then
                Part.Append(letter).Append(Value(at + 1))
                at += 2
            ElseIf letter = Separator Then
                Result.Add(Unescaped(Part.ToString()))
                Part.Clear()
                at += 1
            Else
                Part.Append(letter)
                at += 1
            End If
        Loop
        Result.Add(Unescaped(Part.ToString()))
        Return Result
    End Function

    Private Function Part(Parts As List(Of String), Index As Integer) As String
        ' Components missing from the end read as empty. For example, "Doe;John" fills only Family
        ' and Given.
        If Index >= Parts.Count Then Return ""
        Return Parts(Index).Trim()
    End Function

    ''' <summary>Fill one property of <paramref name="Card"/>. <paramref name="RawParameters"/> and <paramref name="Value"/> are kept as written so a property this build does not know survives with every detail, and <paramref name="Version"/> is the level the file claims to speak.</summary>
    Private Sub Taken(Card As Contact, Name As String, RawParameters As String, Params As Dictionary(Of String, List(Of String)), Value As String, Version As String)
        Select Case Name
            Case "UID"
                Card.Uid = Value.Trim()
            Case "KIND"
                Card.Kind = Value.Trim().ToLowerInvariant()
            Case "FN"
                Card.FormattedName = Unescaped(Value).Trim()
            Case "N"
                Dim Parts As List(Of String) = Pieces(Value, ";"c)
                Card.Family = Part(Parts, 0)
                Card.Given = Part(Parts, 1)
                Card.Additional = Part(Parts, 2)
                Card.Prefix = Part(Parts, 3)
                Card.Suffix = Part(Parts, 4)
            Case "NICKNAME"
                ' Empty nicknames are dropped and the rest are joined with ", ". On writing, the
                ' commas are escaped, so the nicknames come back as one value with the same text.
                Card.Nickname = String.Join(", ", Pieces(Value, ","c).Where(Function(P) P.Trim() <> ""))
            Case "ORG"
                Dim Parts As List(Of String) = Pieces(Value, ";"c)
                Card.Organisation = Part(Parts, 0)
                ' Every organisational unit after the first is joined into Department, so it is
                ' written back as a single unit.
                Card.Department = String.Join(", ", Parts.Skip(1).Where(Function(P) P.Trim() <> ""))
            Case "TITLE"
                Card.Title = Unescaped(Value).Trim()
            Case "ROLE"
                Card.Role = Unescaped(Value).Trim()
            Case "BDAY"
                Card.Birthday = Value.Trim()
            Case "ANNIVERSARY"
                Card.Anniversary = Value.Trim()
            Case "GENDER"
                Card.Gender = Value.Trim()
            Case "NOTE"
                Card.Note = Unescaped(Value).Trim()
            Case "REV"
                Card.Revision = ParsedTime(Value.Trim())
            Case "TEL"
                Dim Number As String = Unescaped(Value).Trim()
                ' A "tel:" prefix is removed so the number is kept the same way whether it was
                ' written as text or as an address.
                If Number.StartsWith("tel:", StringComparison.OrdinalIgnoreCase) Then Number = Number.Substring(4)
                Card.Phones.Add(Labelled(New ContactField(Number), Params))
            Case "EMAIL"
                Card.Emails.Add(Labelled(New ContactField(Unescaped(Value).Trim()), Params))
            Case "URL"
                Card.Urls.Add(Labelled(New ContactField(Unescaped(Value).Trim()), Params))
            Case "ADR"
                Dim Parts As List(Of String) = Pieces(Value, ";"c)
                Dim Address As New ContactAddress With {
                    .PoBox = Part(Parts, 0), .Extended = Part(Parts, 1), .Street = Part(Parts, 2),
                    .Locality = Part(Parts, 3), .Region = Part(Parts, 4), .PostalCode = Part(Parts, 5),
                    .Country = Part(Parts, 6)}
                ' The field is changed in place, so the returned value is not needed.
                Labelled(Address, Params)
                Address.Value = Address.OneLine
                If Address.IsEmpty = False Then Card.Addresses.Add(Address)
            Case "CATEGORIES"
                For Each Category As String In Pieces(Value, ","c)
                    If IsSystemCategory(Category) = False Then Card.AddCategory(Category)
                Next
            Case "PHOTO"
                TakenPhoto(Card, Params, Value)
            ' PRODID is dropped rather than kept as an extra because the writer always adds its
            ' own, so keeping it would give two PRODID lines on export.
            Case "PRODID", "LABEL", "X-ABUID", "AGENT", "X-ABLABEL", "X-ABADR"
                ' these are dropped and not kept on the card
            Case Else
                Card.Extras.Add(New ContactExtra With {.Name = Name, .Parameters = RawParameters, .Value = Value})
        End Select
    End Sub

    ''' <summary>Read the TYPE and PREF parameters of a repeated value, such as TYPE=HOME;PREF=1, into the field and return the field.</summary>
    Private Function Labelled(Of T As ContactField)(Field As T, Params As Dictionary(Of String, List(Of String))) As T
        Dim Types As List(Of String) = Nothing
        If Params.TryGetValue("TYPE", Types) Then
            For Each Kind As String In Types
                Field.AddKind(Kind)
            Next
        End If
        ' Any PREF, even an empty "PREF=" or a low rank such as PREF=50, marks the field
        ' preferred. On writing, this always comes back as PREF=1.
        If Params.ContainsKey("PREF") Then Field.Preferred = True
        Return Field
    End Function

    ''' <summary>Read a photo value into the card, whether as a data address, as base64 bytes marked by an ENCODING parameter, or as a plain address.</summary>
    Private Sub TakenPhoto(Card As Contact, Params As Dictionary(Of String, List(Of String)), Value As String)
        Dim Address As String = Value.Trim()
        If Address = "" Then Return
        If Address.StartsWith("data:", StringComparison.OrdinalIgnoreCase) Then
            Dim Comma As Integer = Address.IndexOf(","c)
            If Comma < 0 Then Return
            ' The media type is the text between "data:" and the first ";" or ",". For example,
            ' "data:image/png;base64,..." gives "image/png".
            Dim MediaType As String = Address.Substring(5, Comma - 5).Split(";"c)(0)
            Try
                ' Spaces and tabs inside the data are removed before decoding. If decoding fails,
                ' the card's photo is left as it was.
                Card.PhotoBytes = Convert.FromBase64String(Address.Substring(Comma + 1).Replace(" ", "").Replace(vbTab, ""))
                Card.PhotoType = TypeWord(MediaType)
                Card.Photo = ""
            Catch Ex As Exception
            End Try
        ElseIf Has(Params, "ENCODING", "b") OrElse Has(Params, "ENCODING", "BASE64") Then
            Try
                Card.PhotoBytes = Convert.FromBase64String(Address.Replace(" ", "").Replace(vbTab, ""))
                Card.PhotoType = TypeWord(If(ParamValue(Params, "TYPE"), ""))
                ' TYPE is tried first and MEDIATYPE is used only when TYPE names no known format.
                If Card.PhotoType = "" Then Card.PhotoType = TypeWord(ParamValue(Params, "MEDIATYPE"))
                Card.Photo = ""
            Catch Ex As Exception
            End Try
        Else
            ' A plain photo address clears any bytes, so the last PHOTO line of a card decides the
            ' photo.
            Card.Photo = Address
            Card.PhotoBytes = Nothing
        End If
    End Sub

    ''' <summary>True for a Google group name this app does not keep as an ordinary category.</summary>
    Public Function IsSystemCategory(Name As String) As Boolean
        Dim Clean As String = (If(Name, "")).Trim()
        Return Clean.Equals("myContacts", StringComparison.OrdinalIgnoreCase) OrElse
            Clean.Equals("starred", StringComparison.OrdinalIgnoreCase) OrElse
            Clean.Equals("* My Contacts", StringComparison.OrdinalIgnoreCase)
    End Function

    ''' <summary>The picture format a photo type names, where <c>image/jpeg</c> becomes <c>jpeg</c>, or an empty string if it is not a known picture format.</summary>
    Public Function TypeWord(Named As String) As String
        Dim Word As String = (If(Named, "")).Trim().ToLowerInvariant()
        If Word.StartsWith("image/") Then Word = Word.Substring(6)
        ' "jpg" is turned into "jpeg" so only one word is ever used for that format.
        If Word = "jpeg" OrElse Word = "jpg" Then Return "jpeg"
        If Word = "png" OrElse Word = "gif" OrElse Word = "bmp" OrElse Word = "webp" Then Return Word
        Return ""
    End Function

    ''' <summary>The format of a picture answered by its own first bytes, or an empty string if it is not recognised.</summary>
    Public Function Sniffed(Bytes As Byte()) As String
        If Bytes Is Nothing OrElse Bytes.Length < 12 Then Return ""
        If Bytes(0) = 255 AndAlso Bytes(1) = 216 Then Return "jpeg"
        If Bytes(0) = 137 AndAlso Bytes(1) = 80 AndAlso Bytes(2) = 78 AndAlso Bytes(3) = 71 Then Return "png"
        If Bytes(0) = 71 AndAlso Bytes(1) = 73 AndAlso Bytes(2) = 70 Then Return "gif"
        If Bytes(0) = 66 AndAlso Bytes(1) = 77 Then Return "bmp"
        If Bytes(0) = 82 AndAlso Bytes(1) = 73 AndAlso Bytes(8) = 87 AndAlso Bytes(9) = 69 Then Return "webp"
        Return ""
    End Function

    ''' <summary>Read a date and time in any of the forms a vCard can use, answered in UTC, or nothing if it is not read.</summary>
    Private Function ParsedTime(Value As String) As Date?
        If Value = "" Then Return Nothing
        Dim Read As Date
        Dim Forms() As String = {"yyyyMMddTHHmmssZ", "yyyyMMddTHHmmss", "yyyy-MM-ddTHH:mm:ssZ", "yyyy-MM-ddTHH:mm:ss", "yyyy-MM-dd", "yyyyMMdd"}
        ' A value with no zone is taken as UTC, and every result is converted to UTC.
        If Date.TryParseExact(Value, Forms, Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.AssumeUniversal Or Globalization.DateTimeStyles.AdjustToUniversal, Read) Then Return Read
        ' Forms not in the list, such as ones with an offset, are tried here.
        If Date.TryParse(Value, Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.AssumeUniversal Or Globalization.DateTimeStyles.AdjustToUniversal, Read) Then Return Read
        Return Nothing
    End Function

    ''' <summary>Write a list of cards in vCard 4.0. <paramref name="Embedded"/>, if given, is asked for the photo bytes of a card that holds its photo only by address.</summary>
    Public Function Written(Cards As IEnumerable(Of Contact), Optional Embedded As Func(Of Contact, Byte()) = Nothing) As String
        Dim Result As New System.Text.StringBuilder()
        For Each Card As Contact In Cards
            Result.Append(WrittenOne(Card, Embedded))
        Next
        Return Result.ToString()
    End Function

    ''' <summary>Write one card in vCard 4.0, folding every line so it fits. <paramref name="Embedded"/>, if given, is asked for the photo bytes of a card that holds its photo only by address.</summary>
    Public Function WrittenOne(Card As Contact, Optional Embedded As Func(Of Contact, Byte()) = Nothing) As String
        Dim Lines As New List(Of String)
        Lines.Add("BEGIN:VCARD")
        ' The version written is always 4.0, whatever level the card was read from.
        Lines.Add("VERSION:4.0")
        Lines.Add("PRODID:" & ProductId)
        If Card.Uid <> "" Then Lines.Add("UID:" & Card.Uid)
        ' "individual" is the default kind, so it is not written out
        If Card.Kind <> "" AndAlso Card.Kind <> "individual" Then Lines.Add("KIND:" & Card.Kind)
        ' FN is always written, even when DisplayName is empty, since a vCard 4.0 card needs an FN
        ' line.
        Lines.Add("FN:" & Escaped(Card.DisplayName))
        ' N is written only when at least one name part has text.
        If {Card.Family, Card.Given, Card.Additional, Card.Prefix, Card.Suffix}.Any(Function(P) P.Trim() <> "") Then
            Lines.Add("N:" & String.Join(";", {Card.Family, Card.Given, Card.Additional, Card.Prefix, Card.Suffix}.Select(Function(P) Escaped(P))))
        End If
        If Card.Nickname.Trim() <> "" Then Lines.Add("NICKNAME:" & Escaped(Card.Nickname))
        If Card.Organisation.Trim() <> "" OrElse Card.Department.Trim() <> "" Then
            Lines.Add("ORG:" & Escaped(Card.Organisation) & If(Card.Department.Trim() = "", "", ";" & Escaped(Card.Department)))
        End If
        If Card.Title.Trim() <> "" Then Lines.Add("TITLE:" & Escaped(Card.Title))
        If Card.Role.Trim() <> "" Then Lines.Add("ROLE:" & Escaped(Card.Role))
        If Card.Birthday.Trim() <> "" Then Lines.Add("BDAY:" & Card.Birthday.Trim())
        If Card.Anniversary.Trim() <> "" Then Lines.Add("ANNIVERSARY:" & Card.Anniversary.Trim())
        If Card.Gender.Trim() <> "" Then Lines.Add("GENDER:" & Card.Gender.Trim())
        For Each Number As ContactField In Card.Phones
            If Number.Value.Trim() <> "" Then Lines.Add("TEL" & Typed(Number) & ":" & Escaped(Number.Value.Trim()))
        Next
        For Each Address As ContactField In Card.Emails
            If Address.Value.Trim() <> "" Then Lines.Add("EMAIL" & Typed(Address) & ":" & Escaped(Address.Value.Trim()))
        Next
        For Each Place As ContactAddress In Card.Addresses
            If Place.IsEmpty = False Then Lines.Add("ADR" & Typed(Place) & ":" & String.Join(";", {Place.PoBox, Place.Extended, Place.Street, Place.Locality, Place.Region, Place.PostalCode, Place.Country}.Select(Function(P) Escaped(P))))
        Next
        For Each Address As ContactField In Card.Urls
            If Address.Value.Trim() <> "" Then Lines.Add("URL" & Typed(Address) & ":" & Address.Value.Trim())
        Next
        If Card.Categories.Count > 0 Then Lines.Add("CATEGORIES:" & String.Join(",", Card.Categories.Select(Function(C) Escaped(C))))
        If Card.Note.Trim() <> "" Then Lines.Add("NOTE:" & Escaped(Card.Note))
        Dim Photo As String = PhotoWritten(Card, Embedded)
        If Photo <> "" Then Lines.Add(Photo)
        ' A card with no Revision gets the current time, so two exports of that card differ in
        ' REV.
        Dim Changed As Date = If(Card.Revision, Date.UtcNow)
        Lines.Add("REV:" & Changed.ToUniversalTime().ToString("yyyyMMdd'T'HHmmss'Z'", Globalization.CultureInfo.InvariantCulture))
        ' Extras are written after the known properties as their own lines, and an extra with no
        ' name is skipped.
        For Each Extra As ContactExtra In Card.Extras
            If Extra.Name <> "" Then Lines.Add(Extra.Line)
        Next
        Lines.Add("END:VCARD")
        Dim Output As New System.Text.StringBuilder()
        For Each Line As String In Lines
            ' Every line, END included, is folded and ends with CRLF.
            Output.Append(Folded(Line)).Append(vbCrLf)
        Next
        Return Output.ToString()
    End Function

    Private Function Typed(Field As ContactField) As String
        Dim Result As String = ""
        If Field.Kinds.Count > 0 Then Result &= ";TYPE=" & String.Join(",", Field.Kinds)
        ' The preference level is not kept, so every preferred field is written with PREF=1.
        If Field.Preferred Then Result &= ";PREF=1"
        Return Result
    End Function

    ''' <summary>Build the PHOTO line for a card: photo bytes are written inline as a data address; a card with no bytes but a photo address asks <paramref name="Embedded"/>, if given, for the bytes; otherwise the photo address is written as it is, or nothing if there is none.</summary>
    Private Function PhotoWritten(Card As Contact, Embedded As Func(Of Contact, Byte())) As String
        Dim Image As Byte() = Card.PhotoBytes
        Dim Sort As String = Card.PhotoType
        ' Embedded is asked only when the card has no bytes but does have a photo address. If it
        ' throws, the address is written instead.
        If Image Is Nothing AndAlso Embedded IsNot Nothing AndAlso Card.Photo <> "" Then
            Try
                Image = Embedded(Card)
                ' The fetched bytes are typed by their content, not by the stored PhotoType.
                If Image IsNot Nothing Then Sort = Sniffed(Image)
            Catch Ex As Exception
                Image = Nothing
            End Try
        End If
        ' Zero bytes count as no photo.
        If Image IsNot Nothing AndAlso Image.Length > 0 Then
            If Sort = "" Then Sort = Sniffed(Image)
            ' Bytes whose format is not recognised are labelled jpeg.
            If Sort = "" Then Sort = "jpeg"
            Return "PHOTO:data:image/" & Sort & ";base64," & Convert.ToBase64String(Image)
        End If
        If Card.Photo.Trim() <> "" Then Return "PHOTO:" & Card.Photo.Trim()
        Return ""
    End Function

    ''' <summary>Put the backslash escaping into a value.</summary>
    Public Function Escaped(Value As String) As String
        If String.IsNullOrEmpty(Value) Then Return ""
        ' Backslashes are doubled first so the escapes added after them are not doubled again.
        ' CRLF is replaced before lone LF or CR so it becomes one \n, not two. For example, "a,b"
        ' becomes "a\,b".
        Return Value.Replace("\", "\\").Replace(vbCrLf, "\n").Replace(vbLf, "\n").Replace(vbCr, "\n").Replace(",", "\,").Replace(";", "\;")
    End Function

    ''' <summary>Fold a line so no line is longer than seventy-five bytes, breaking with a line break and a space.</summary>
    Private Function Folded(Line As String) As String
        If System.Text.Encoding.UTF8.GetByteCount(Line) <= 75 Then Return Line
        Dim Result As New System.Text.StringBuilder()
        Dim Piece As New System.Text.StringBuilder()
        Dim PieceBytes As Integer = 0
        ' The first line may hold 75 bytes. Each later line holds 74, so that with its leading
        ' space it is also 75 bytes. Width is counted in UTF-8 bytes, so a break never falls
        ' inside a character's bytes. Text elements keep a surrogate pair (an emoji, say) whole.
        Dim Room As Integer = 75
        Dim Elements = Globalization.StringInfo.GetTextElementEnumerator(Line)
        While Elements.MoveNext()
            Dim Character As String = Elements.GetTextElement()
            Dim Width As Integer = System.Text.Encoding.UTF8.GetByteCount(Character)
            If PieceBytes + Width > Room Then
                Result.Append(Piece.ToString()).Append(vbCrLf).Append(" ")
                Piece.Clear()
                PieceBytes = 0
                Room = 74
            End If
            Piece.Append(Character)
            PieceBytes += Width
        End While
        Result.Append(Piece.ToString())
        Return Result.ToString()
    End Function

End Module
