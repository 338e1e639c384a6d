''' <summary>
''' TagTool HEX                  decodes tag hex text (PC word, then the EPC words) and prints the kind and fields.
''' TagTool KIND FIELD...        encodes a tag from its fields and prints its hex text and tag URI.
''' </summary>
Module Program

    Private Const Usage As String =
        "usage: TagTool HEX" & vbLf &
        "       TagTool 96|128 FILTER PROCCODE ITEM PROCCODECHECK MFR PLANT STATION yyyy-M-d SHIFT SERIAL" & vbLf &
        "       TagTool bay WAREHOUSE AISLE BAY SHELF SLOT ANTENNA" & vbLf &
        "       TagTool employee BADGEID" & vbLf &
        "       TagTool placard COLORCODE"

    Function Main(args As String()) As Integer
        CALVENEX96Factory.Register()
        CALVENEX128Factory.Register()
        CALVENEXBayTagFactory.Register()
        CALVENEXEmployeeFactory.Register()
        CALVENEXPlacardFactory.Register()
        Try
            ' Exactly one argument is always decoded as hex, so a kind word alone, such as
            ' "employee", is tried as hex rather than shown the usage.
            If args.Length = 1 Then Return Decode(args(0))
            Dim f = args.Skip(1).ToArray()
            Dim tag As EPCEncoding
            ' The key joins the lowercased kind and the number of fields after it, so "Bay w a 1 2
            ' 3 4" gives "bay/6"; no arguments gives "/0", which reaches Case Else and exit code
            ' 2.
            Select Case If(args.Length > 0, args(0).ToLowerInvariant(), "") & "/" & f.Length
                Case "96/10", "128/10"
                    ' CByte throws on text that is no number or a number above 255; the catch
                    ' below turns that into exit code 1.
                    Dim fv = CType(CByte(f(0)), FilterValues), pc = CType(CByte(f(1)), ProcessCodes), pcc = CType(CByte(f(3)), ProcessCodes)
                    If args(0) = "96" Then
                        ' Fields are passed in the usage order, with the item number f(2) and the
                        ' station f(7) left as text.
                        tag = New CALVENEX96(fv, pc, f(2), pcc, CByte(f(4)), CByte(f(5)), CByte(f(6)), f(7), CByte(f(8)), CUShort(f(9)))
                    Else
                        tag = New CALVENEX128(fv, pc, f(2), pcc, CByte(f(4)), CByte(f(5)), CByte(f(6)), f(7), CByte(f(8)), CUShort(f(9)))
                    End If
                ' Warehouse and aisle stay text, bay and shelf must fit a byte, and slot and
                ' antenna must fit 0 to 65535.
                Case "bay/6" : tag = New CALVENEXBayTag(f(0), f(1), CByte(f(2)), CByte(f(3)), CUShort(f(4)), CUShort(f(5)))
                Case "employee/1" : tag = New CALVENEXEmployee(f(0))
                Case "placard/1" : tag = New CALVENEXPlacard(f(0))
                Case Else
                    Console.Error.WriteLine(Usage)
                    Return 2
            End Select
            Console.WriteLine("hex: " & tag.GetHexStringFull())
            Console.WriteLine("uri: " & tag.GetTagUriString())
            Return 0
        Catch ex As Exception
            Console.Error.WriteLine("error: " & ex.Message)
            Return 1
        End Try
    End Function

    Private Function Decode(hex As String) As Integer
        Dim tag As EPCEncoding = Nothing
        ' On failure tag stays Nothing and no field is printed.
        If Not EPCEncodingFactory.TryParseHex(hex, tag) Then
            Console.Error.WriteLine("'" & hex & "' is not the hex text of a CALVENEX tag (96, 128, bay, employee or placard).")
            Return 1
        End If
        Console.WriteLine("kind: " & tag.GetType().Name)
        ' This branch prints the same ten fields that the 96/128 encoding takes on the command
        ' line.
        If TypeOf tag Is IAWCTag Then
            Dim t = DirectCast(tag, IAWCTag)
            Console.WriteLine("filter value: {0}, process code: {1}, item number: {2}, process code check: {3}", t.FilterValue, t.ProcCode, t.ItemNumber, t.ProcCodeCheck)
            Console.WriteLine("mfr code: {0}, plant code: {1}, station id: {2}, shift date: {3:yyyy-MM-dd}, shift: {4}, serial number: {5}",
                              t.MfrCode, t.PlantCode, t.StationId, t.ShiftDate, t.Shift, t.SerialNumber)
        ElseIf TypeOf tag Is CALVENEXBayTag Then
            Dim t = DirectCast(tag, CALVENEXBayTag)
            Console.WriteLine("warehouse: {0}, aisle: {1}, bay: {2}, shelf: {3}, slot: {4}, antenna config: {5}", t.Warehouse, t.Aisle, t.Bay, t.Shelf, t.Slot, t.AntennaConfig)
        ElseIf TypeOf tag Is CALVENEXEmployee Then
            Console.WriteLine("badge id: " & DirectCast(tag, CALVENEXEmployee).BadgeId)
        ElseIf TypeOf tag Is CALVENEXPlacard Then
            Console.WriteLine("color code: " & DirectCast(tag, CALVENEXPlacard).ColorCode)
        End If
        ' The URI is printed for any parsed kind, including one that matches no branch above and
        ' shows only its type name.
        Console.WriteLine("uri: " & tag.GetTagUriString())
        Return 0
    End Function

End Module
