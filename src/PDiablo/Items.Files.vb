' Loads prefix and suffix tables once from comma-separated data files, and saves and reloads the
' item list and its magic-affect records as two more comma-separated files. Each loader reads one
' line at a time, skips lines that start with an apostrophe, and grows its module-level array by
' one slot per data line. It walks each line with two cursors, taking the text before each comma
' in a fixed column order and the rest of the line as the last field. SaveItems writes ItemList
' and ItemAff in exactly the column order LoadItems reads back, so the two must change together.
' The structures at the end are the record shapes these arrays hold.
Imports PDiablo.Diablo
Imports PDiablo.Vars
Namespace PDiablo
Partial Public Module Items

    'Speeding Up The Loading Of The Items Up
    Public Sub LoadPrefix()
        ' Prefix is loaded at most once per run. After the ReDim below the array is no longer
        ' Nothing, so any later call returns at once, even after a load that threw part way
        ' through.
        If Prefix IsNot Nothing Then Exit Sub

        ' Starting with one slot means a file with no data lines leaves Prefix holding a single
        ' default record rather than an empty array.
        ReDim Prefix(0)
        Dim SpcCnt As Short = 0
        ' SPointer is the 0-based start of the current field. NxtSpc holds the 1-based position
        ' InStr returns for the next comma, which is also the 0-based index of the character just
        ' after that comma.
        Dim SPointer As Short
        Dim NxtSpc As Short

        Dim r As New System.IO.StreamReader(Diablo.MainLoc & "\Data\Prefix.dia")
        Try
        While r.EndOfStream = False
            Dim ln As String = r.ReadLine
            'If the line is a comment, skip it
            If Strings.Left(ln, 1) = "'" Then GoTo Skip

            ' Growing by one slot per data line keeps SpcCnt equal to the number of records stored
            ' so far. Comment lines jump past both this ReDim and the increment, so they leave no
            ' gaps.
            ReDim Preserve Prefix(SpcCnt)
            SPointer = 0
            ' A blank line or one with too few commas makes InStr return 0, so the Substring
            ' length goes negative and throws. The Finally block still closes the reader, and the
            ' exception reaches the caller.
            NxtSpc = InStr(SPointer + 1, ln, ",")

            ' For a line beginning "Fine,1,5," InStr returns 5, so Substring(0, 5 - 0 - 1) takes
            ' "Fine". SPointer then becomes 5, and the next search starts at 1-based position 6,
            ' which is the character right after the comma.
            Prefix(SpcCnt).Title = ln.Substring(SPointer, (NxtSpc - SPointer) - 1)
            SPointer = NxtSpc
            NxtSpc = InStr(SPointer + 1, ln, ",")

            ' The column text becomes a Short through Visual Basic's implicit string conversion,
            ' so non-numeric or empty text in this column throws.
            Prefix(SpcCnt).MinValue = ln.Substring(SPointer, (NxtSpc - SPointer) - 1)
            SPointer = NxtSpc
            NxtSpc = InStr(SPointer + 1, ln, ",")

            Prefix(SpcCnt).MaxValue = ln.Substring(SPointer, (NxtSpc - SPointer) - 1)
            SPointer = NxtSpc
            NxtSpc = InStr(SPointer + 1, ln, ",")

            ' Occurance is a String, so this column is kept as raw text with no conversion.
            Prefix(SpcCnt).Occurance = ln.Substring(SPointer, (NxtSpc - SPointer) - 1)
            SPointer = NxtSpc
            NxtSpc = InStr(SPointer + 1, ln, ",")

            Prefix(SpcCnt).qLvl = ln.Substring(SPointer, (NxtSpc - SPointer) - 1)
            SPointer = NxtSpc
            NxtSpc = InStr(SPointer + 1, ln, ",")

            ' Steps, Min, Max and Range may be left blank in the file. An empty column is stored
            ' as 0 here because converting an empty string to a number would throw.
            If ln.Substring(SPointer, (NxtSpc - SPointer) - 1) = "" Then
                Prefix(SpcCnt).Steps = 0
            Else
                Prefix(SpcCnt).Steps = ln.Substring(SPointer, (NxtSpc - SPointer) - 1)
            End If
            SPointer = NxtSpc
            NxtSpc = InStr(SPointer + 1, ln, ",")

            If ln.Substring(SPointer, (NxtSpc - SPointer) - 1) = "" Then
                Prefix(SpcCnt).Min = 0
            Else
                Prefix(SpcCnt).Min = ln.Substring(SPointer, (NxtSpc - SPointer) - 1)
            End If
            SPointer = NxtSpc
            NxtSpc = InStr(SPointer + 1, ln, ",")

            If ln.Substring(SPointer, (NxtSpc - SPointer) - 1) = "" Then
                Prefix(SpcCnt).Max = 0
            Else
                Prefix(SpcCnt).Max = ln.Substring(SPointer, (NxtSpc - SPointer) - 1)
            End If
            SPointer = NxtSpc
            NxtSpc = InStr(SPointer + 1, ln, ",")

            If ln.Substring(SPointer, (NxtSpc - SPointer) - 1) = "" Then
                Prefix(SpcCnt).Range = 0
            Else
                Prefix(SpcCnt).Range = ln.Substring(SPointer, (NxtSpc - SPointer) - 1)
            End If
            SPointer = NxtSpc
            ' The last column has no trailing comma, so its length runs to the end of the line.
            ' With Len 20 and SPointer 17, the final three characters are taken.
            NxtSpc = Len(ln)

            Prefix(SpcCnt).Multiplier = ln.Substring(SPointer, CShort(NxtSpc - SPointer))

            SpcCnt += 1
Skip:
        End While
        Finally
        ' Closing in Finally releases the file handle whether parsing ends normally or through an
        ' exception.
        r.Close()
        End Try
    End Sub
    ''' <summary>
    ''' Parses Suffix.dia into Suffix exactly as LoadPrefix parses its file. It has the same
    ''' load-once guard, the same comment skipping, and the same blank-to-zero rule for the Steps,
    ''' Min, Max and Range columns.
    ''' </summary>
    Public Sub LoadSuffix()
        If Suffix IsNot Nothing Then Exit Sub
        ReDim Suffix(0)
        Dim SpcCnt As Short = 0
        Dim SPointer As Short
        Dim NxtSpc As Short
        Dim r As New System.IO.StreamReader(Diablo.MainLoc & "\Data\Suffix.dia")
        Try
        While r.EndOfStream = False
            Dim ln As String = r.ReadLine
            'If the line is a comment, skip it
            If Strings.Left(ln, 1) = "'" Then GoTo Skip
            ReDim Preserve Suffix(SpcCnt)
            SPointer = 0
            NxtSpc = InStr(SPointer + 1, ln, ",")


            Suffix(SpcCnt).Title = ln.Substring(SPointer, (NxtSpc - SPointer) - 1)
            SPointer = NxtSpc
            NxtSpc = InStr(SPointer + 1, ln, ",")

            Suffix(SpcCnt).MinValue = ln.Substring(SPointer, (NxtSpc - SPointer) - 1)
            SPointer = NxtSpc
            NxtSpc = InStr(SPointer + 1, ln, ",")

            Suffix(SpcCnt).MaxValue = ln.Substring(SPointer, (NxtSpc - SPointer) - 1)
            SPointer = NxtSpc
            NxtSpc = InStr(SPointer + 1, ln, ",")

            Suffix(SpcCnt).Occurance = ln.Substring(SPointer, (NxtSpc - SPointer) - 1)
            SPointer = NxtSpc
            NxtSpc = InStr(SPointer + 1, ln, ",")

            Suffix(SpcCnt).qLvl = ln.Substring(SPointer, (NxtSpc - SPointer) - 1)
            SPointer = NxtSpc
            NxtSpc = InStr(SPointer + 1, ln, ",")

            If ln.Substring(SPointer, (NxtSpc - SPointer) - 1) = "" Then
                Suffix(SpcCnt).Steps = 0
            Else
                Suffix(SpcCnt).Steps = ln.Substring(SPointer, (NxtSpc - SPointer) - 1)
            End If
            SPointer = NxtSpc
            NxtSpc = InStr(SPointer + 1, ln, ",")

            If ln.Substring(SPointer, (NxtSpc - SPointer) - 1) = "" Then
                Suffix(SpcCnt).Min = 0
            Else
                Suffix(SpcCnt).Min = ln.Substring(SPointer, (NxtSpc - SPointer) - 1)
            End If
            SPointer = NxtSpc
            NxtSpc = InStr(SPointer + 1, ln, ",")

            If ln.Substring(SPointer, (NxtSpc - SPointer) - 1) = "" Then
                Suffix(SpcCnt).Max = 0
            Else
                Suffix(SpcCnt).Max = ln.Substring(SPointer, (NxtSpc - SPointer) - 1)
            End If
            SPointer = NxtSpc
            NxtSpc = InStr(SPointer + 1, ln, ",")


            If ln.Substring(SPointer, (NxtSpc - SPointer) - 1) = "" Then
                Suffix(SpcCnt).Range = 0
            Else
                Suffix(SpcCnt).Range = ln.Substring(SPointer, (NxtSpc - SPointer) - 1)
            End If
            SPointer = NxtSpc
            NxtSpc = Len(ln)

            Suffix(SpcCnt).Multiplier = ln.Substring(SPointer, CShort(NxtSpc - SPointer))


            SpcCnt += 1
Skip:
        End While
        Finally
        r.Close()
        End Try
    End Sub

    ''' <summary>
    ''' Writes every ItemList record and then every ItemAff record as one comma-joined line each,
    ''' and overwrites both files. Values are formatted by string concatenation, so Identified is
    ''' written as True or False. Text fields must not contain commas, because LoadItems splits on
    ''' every comma and would shift all later columns.
    ''' </summary>
    Public Sub SaveItems()
        Dim s As New System.IO.StreamWriter(Diablo.MainLoc & "Item.dia", False)
        For i As Short = 0 To CShort(ItemList.Length - 1)
            Dim InputLine As String = ItemList(i).ItType & ","
            InputLine &= ItemList(i).ItName & ","
            InputLine &= ItemList(i).AC & ","
            InputLine &= ItemList(i).MinDam & ","
            InputLine &= ItemList(i).MaxDam & ","
            InputLine &= ItemList(i).Count & ","
            InputLine &= ItemList(i).CurrDurability & ","
            InputLine &= ItemList(i).Identified & ","
            InputLine &= ItemList(i).Affects & ","
            InputLine &= ItemList(i).Value & ","
            ' MagNo ends the line with no trailing comma, which is why LoadItems reads its last
            ' column up to the line's length.
            InputLine &= ItemList(i).MagNo
            s.Write(InputLine & vbCrLf)
        Next
        s.Close()
        ' The same variable is reused for the second file. The first writer is closed just above,
        ' so Item.dia is flushed before MgAff.dia is opened.
        s = New System.IO.StreamWriter(Diablo.MainLoc & "MgAff.dia", False)
        For i As Short = 0 To CShort(ItemAff.Length - 1)
            Dim InputLine As String = ItemAff(i).ItemListLocation & ","
            InputLine &= ItemAff(i).IncMana & ","
            InputLine &= ItemAff(i).IncLife & ","
            InputLine &= ItemAff(i).IncStr & ","
            InputLine &= ItemAff(i).IncMag & ","
            InputLine &= ItemAff(i).IncDex & ","
            InputLine &= ItemAff(i).IncVit & ","
            InputLine &= ItemAff(i).IncSpellLvl & ","
            InputLine &= ItemAff(i).IncDamage & ","
            InputLine &= ItemAff(i).LessDmgTaken & ","
            InputLine &= ItemAff(i).PercentAC & ","
            InputLine &= ItemAff(i).PercentToHit & ","
            InputLine &= ItemAff(i).PercentDamage & ","
            InputLine &= ItemAff(i).PercentStealLife & ","
            InputLine &= ItemAff(i).PercentStealMana & ","
            InputLine &= ItemAff(i).PercentDurability & ","
            InputLine &= ItemAff(i).FireDam & ","
            InputLine &= ItemAff(i).FireRes & ","
            InputLine &= ItemAff(i).LightningDam & ","
            InputLine &= ItemAff(i).LightningRes & ","
            InputLine &= ItemAff(i).MagicRes
            s.Write(InputLine & vbCrLf)
        Next
        s.Close()
    End Sub

    ''' <summary>
    ''' Unlike the prefix and suffix loaders, this has no load-once guard. Each call discards the
    ''' current ItemList and ItemAff and rebuilds them from Item.dia and MgAff.dia, so changes not
    ''' yet passed to SaveItems are lost.
    ''' </summary>
    Public Sub LoadItems()
        ReDim ItemList(0)
        Dim SpcCnt As Short = 0
        Dim SPointer As Short
        Dim NxtSpc As Short
        Dim r As New System.IO.StreamReader(Diablo.MainLoc & "Item.dia")
        Try
        While r.EndOfStream = False
            Dim ln As String = r.ReadLine
            'If the line is a comment, skip it
            If Strings.Left(ln, 1) = "'" Then GoTo Skip
            ReDim Preserve ItemList(SpcCnt)
            SPointer = 0
            NxtSpc = InStr(SPointer + 1, ln, ",")
            ' ItType and ItName stay as text. The numeric columns after them are converted
            ' implicitly, so non-numeric text in any of them aborts the load.
            ItemList(SpcCnt).ItType = ln.Substring(SPointer, (NxtSpc - SPointer) - 1)
            SPointer = NxtSpc
            NxtSpc = InStr(SPointer + 1, ln, ",")

            ItemList(SpcCnt).ItName = ln.Substring(SPointer, (NxtSpc - SPointer) - 1)
            SPointer = NxtSpc
            NxtSpc = InStr(SPointer + 1, ln, ",")

            ItemList(SpcCnt).AC = ln.Substring(SPointer, (NxtSpc - SPointer) - 1)
            SPointer = NxtSpc
            NxtSpc = InStr(SPointer + 1, ln, ",")

            ItemList(SpcCnt).MinDam = ln.Substring(SPointer, (NxtSpc - SPointer) - 1)
            SPointer = NxtSpc
            NxtSpc = InStr(SPointer + 1, ln, ",")

            ItemList(SpcCnt).MaxDam = ln.Substring(SPointer, (NxtSpc - SPointer) - 1)
            SPointer = NxtSpc
            NxtSpc = InStr(SPointer + 1, ln, ",")

            ItemList(SpcCnt).Count = ln.Substring(SPointer, (NxtSpc - SPointer) - 1)
            SPointer = NxtSpc
            NxtSpc = InStr(SPointer + 1, ln, ",")

            ItemList(SpcCnt).CurrDurability = ln.Substring(SPointer, (NxtSpc - SPointer) - 1)
            SPointer = NxtSpc
            NxtSpc = InStr(SPointer + 1, ln, ",")

            ' Identified accepts 0 and 1 directly. Any other text goes through Visual Basic's
            ' string-to-Boolean conversion, which accepts the True and False that SaveItems
            ' writes.
            If ln.Substring(SPointer, (NxtSpc - SPointer) - 1) = "0" Then
                ItemList(SpcCnt).Identified = False
            ElseIf ln.Substring(SPointer, (NxtSpc - SPointer) - 1) = "1" Then
                ItemList(SpcCnt).Identified = True
            Else
                ItemList(SpcCnt).Identified = ln.Substring(SPointer, (NxtSpc - SPointer) - 1)
            End If

            SPointer = NxtSpc
            NxtSpc = InStr(SPointer + 1, ln, ",")

            ItemList(SpcCnt).Affects = ln.Substring(SPointer, (NxtSpc - SPointer) - 1)
            SPointer = NxtSpc
            NxtSpc = InStr(SPointer + 1, ln, ",")

            ItemList(SpcCnt).Value = ln.Substring(SPointer, (NxtSpc - SPointer) - 1)
            SPointer = NxtSpc
            ' MagNo is the final column, read from SPointer to the end of the line just like the
            ' last column of the prefix file.
            NxtSpc = Len(ln)

            ItemList(SpcCnt).MagNo = ln.Substring(SPointer, CShort(NxtSpc - SPointer))

            SpcCnt += 1
Skip:
        End While
        Finally
        r.Close()
        End Try

        ' The affect file is read in a second, independent pass with its own reset array and
        ' counter. It reuses only the cursor variables and the reader variable.
        ReDim ItemAff(0)
        SpcCnt = 0
        r = New System.IO.StreamReader(Diablo.MainLoc & "MgAff.dia")
        Try
        While r.EndOfStream = False
            Dim ln As String = r.ReadLine
            'If the line is a comment, skip it
            If Strings.Left(ln, 1) = "'" Then GoTo SkipAff
            ReDim Preserve ItemAff(SpcCnt)
            SPointer = 0
            NxtSpc = InStr(SPointer + 1, ln, ",")

            ' The 21 columns are read in the same order SaveItems writes them, and each is
            ' converted to its field's type.
            ItemAff(SpcCnt).ItemListLocation = ln.Substring(SPointer, (NxtSpc - SPointer) - 1)
            SPointer = NxtSpc
            NxtSpc = InStr(SPointer + 1, ln, ",")

            ItemAff(SpcCnt).IncMana = ln.Substring(SPointer, (NxtSpc - SPointer) - 1)
            SPointer = NxtSpc
            NxtSpc = InStr(SPointer + 1, ln, ",")

            ItemAff(SpcCnt).IncLife = ln.Substring(SPointer, (NxtSpc - SPointer) - 1)
            SPointer = NxtSpc
            NxtSpc = InStr(SPointer + 1, ln, ",")

            ' IncStr and the other SByte fields hold only -128 to 127. A column outside that range
            ' fails the conversion and aborts the rest of the load.
            ItemAff(SpcCnt).IncStr = ln.Substring(SPointer, (NxtSpc - SPointer) - 1)
            SPointer = NxtSpc
            NxtSpc = InStr(SPointer + 1, ln, ",")

            ItemAff(SpcCnt).IncMag = ln.Substring(SPointer, (NxtSpc - SPointer) - 1)
            SPointer = NxtSpc
            NxtSpc = InStr(SPointer + 1, ln, ",")

            ItemAff(SpcCnt).IncDex = ln.Substring(SPointer, (NxtSpc - SPointer) - 1)
            SPointer = NxtSpc
            NxtSpc = InStr(SPointer + 1, ln, ",")

            ItemAff(SpcCnt).IncVit = ln.Substring(SPointer, (NxtSpc - SPointer) - 1)
            SPointer = NxtSpc
            NxtSpc = InStr(SPointer + 1, ln, ",")

            ItemAff(SpcCnt).IncSpellLvl = ln.Substring(SPointer, (NxtSpc - SPointer) - 1)
            SPointer = NxtSpc
            NxtSpc = InStr(SPointer + 1, ln, ",")

            ItemAff(SpcCnt).IncDamage = ln.Substring(SPointer, (NxtSpc - SPointer) - 1)
            SPointer = NxtSpc
            NxtSpc = InStr(SPointer + 1, ln, ",")

            ItemAff(SpcCnt).LessDmgTaken = ln.Substring(SPointer, (NxtSpc - SPointer) - 1)
            SPointer = NxtSpc
            NxtSpc = InStr(SPointer + 1, ln, ",")

            ItemAff(SpcCnt).PercentAC = ln.Substring(SPointer, (NxtSpc - SPointer) - 1)
            SPointer = NxtSpc
            NxtSpc = InStr(SPointer + 1, ln, ",")

            ItemAff(SpcCnt).PercentToHit = ln.Substring(SPointer, (NxtSpc - SPointer) - 1)
            SPointer = NxtSpc
            NxtSpc = InStr(SPointer + 1, ln, ",")

            ItemAff(SpcCnt).PercentDamage = ln.Substring(SPointer, (NxtSpc - SPointer) - 1)
            SPointer = NxtSpc
            NxtSpc = InStr(SPointer + 1, ln, ",")

            ItemAff(SpcCnt).PercentStealLife = ln.Substring(SPointer, (NxtSpc - SPointer) - 1)
            SPointer = NxtSpc
            NxtSpc = InStr(SPointer + 1, ln, ",")

            ItemAff(SpcCnt).PercentStealMana = ln.Substring(SPointer, (NxtSpc - SPointer) - 1)
            SPointer = NxtSpc
            NxtSpc = InStr(SPointer + 1, ln, ",")

            ItemAff(SpcCnt).PercentDurability = ln.Substring(SPointer, (NxtSpc - SPointer) - 1)
            SPointer = NxtSpc
            NxtSpc = InStr(SPointer + 1, ln, ",")

            ItemAff(SpcCnt).FireDam = ln.Substring(SPointer, (NxtSpc - SPointer) - 1)
            SPointer = NxtSpc
            NxtSpc = InStr(SPointer + 1, ln, ",")

            ItemAff(SpcCnt).FireRes = ln.Substring(SPointer, (NxtSpc - SPointer) - 1)
            SPointer = NxtSpc
            NxtSpc = InStr(SPointer + 1, ln, ",")

            ItemAff(SpcCnt).LightningDam = ln.Substring(SPointer, (NxtSpc - SPointer) - 1)
            SPointer = NxtSpc
            NxtSpc = InStr(SPointer + 1, ln, ",")

            ItemAff(SpcCnt).LightningRes = ln.Substring(SPointer, (NxtSpc - SPointer) - 1)
            SPointer = NxtSpc
            NxtSpc = Len(ln)

            ' MagicRes is the last column, so it runs from SPointer to the end of the line.
            ItemAff(SpcCnt).MagicRes = ln.Substring(SPointer, CShort(NxtSpc - SPointer))

            SpcCnt += 1
SkipAff:
        End While
        Finally
        ' The Finally closes this second reader even if a line fails to parse. Any records already
        ' stored in ItemAff before the failure remain in place.
        r.Close()
        End Try
    End Sub

    Public Structure GroundItems
        Public GrItPic As Image
        Public GrItName As String
    End Structure
    ''' <summary>
    ''' One record per line of MgAff.dia. LoadItems fills it column by column, and SaveItems writes
    ''' it back in this field order.
    ''' </summary>
    Public Structure ItemAffects
        Public ItemListLocation As Short
        'Mana...
        Public IncMana As Short
        Public IncLife As Short
        Public IncStr As SByte
        Public IncMag As SByte
        Public IncDex As SByte
        Public IncVit As SByte
        Public IncSpellLvl As SByte
        Public IncDamage As Short
        Public LessDmgTaken As SByte
        Public PercentAC As Short
        Public PercentToHit As Short
        Public PercentDamage As Short
        Public PercentStealLife As SByte
        Public PercentStealMana As SByte
        Public PercentDurability As Short
        Public FireDam As Short
        Public FireRes As SByte
        Public LightningDam As Short
        Public LightningRes As SByte
        Public MagicRes As SByte
    End Structure

    Public Structure ItemType
        Public ItType As String
        Public MinDam As Short
        Public MaxDam As Short
        Public MinAC As Short
        Public MaxAC As Short
        Public Durability As Short
        Public Requirements As String
        Public Value As Integer
        Public qlvl As Byte
        Public InvPicNo As Short
        Public GrPicNo As String
        Public InvWid As Byte
        Public InvHei As Byte
        Public TwoHanded As Boolean
        Public ItemClass As Char
    End Structure
    ''' <summary>
    ''' One record per line of Item.dia. LoadItems fills it, and SaveItems writes it in this field
    ''' order, so adding a field means updating both methods together.
    ''' </summary>
    Public Structure ItemVar
        Public ItType As String
        Public ItName As String
        Public AC As Short
        Public MinDam As Short
        Public MaxDam As Short
        Public Count As Integer
        Public CurrDurability As Short
        Public Identified As Boolean
        Public Affects As String
        Public Value As Integer ' Gold
        Public MagNo As Short
    End Structure
    ''' <summary>
    ''' Record shape for Prefix and Suffix entries, one per data line of their files. Steps, Min,
    ''' Max and Range are 0 when their column is blank, while the other columns must hold text their
    ''' type can convert.
    ''' </summary>
    Public Structure MagicItems
        Public Title As String
        Public MinValue As Short
        Public MaxValue As Short
        Public Occurance As String
        Public qLvl As Short
        Public Steps As Integer
        Public Min As Integer
        Public Max As Integer
        Public Range As Short
        Public Multiplier As Integer
    End Structure
End Module
End Namespace
