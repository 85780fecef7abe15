' Keeps a table of toy signals loaded from a .toys file and gives each one a pin number. Numbers
' 0-31 are Port A, 32-63 Port B, 64-95 Port C, 96-127 Port D, 1000-1007 Port X, and -1 means
' unassigned. get_toys fills the module arrays toys and toy_pins. The add, remove, flip, swap,
' insert, shuffle and compact commands then edit each record's prop_pin in place; most of them
' first re-sort toy_pins with sort_toys, and those that need free pins rebuild the free and used
' lists with collect_pin_lists. Sorting moves records, so a position returned by is_signal or
' is_valid_fpga holds only until the next sort, while owner and is_toy refer to the toys array,
' which never moves. Messages and listings go into the shared result buffer, and the gen and save
' routines write the assignments out as a .spin constants file, a .qsf assignment file or a .pins
' list of loadtoys and add commands.
Option Explicit On

Module pin_manager

    ''' <summary>
    ''' One PLL candidate found by change_clock: the resulting frequency and the multiplier and
    ''' divider that produce it.
    ''' </summary>
    Structure pll_data
        Dim freq As Double
        Dim mul As Integer
        Dim div As Integer
    End Structure

    ''' <summary>
    ''' One toy group from the .toys file, stored in toys from index 1. A [TOY] group has qty 1 and
    ''' a pin_count equal to its number of pin lines. A [TOYS] group keeps pin_count 1 and counts
    ''' its pin lines in qty. duplicate counts earlier [TOY] groups with the same name, so a second
    ''' LED group is shown and found as LED.1.
    ''' </summary>
    Structure toy_info
        Dim name As String
        Dim qty As Integer
        Dim description As String
        Dim duplicate As Integer
        Dim pin_count As Integer

        ''' <summary>
        ''' Returns the name in quotes, padded to 12 characters; get_parameters uses it in its debug
        ''' listing of toy references.
        ''' </summary>
        Public Overrides Function ToString() As String
            Dim text As String
            text = Chr(34) & name & Chr(34)

            text += StrDup(12 - Len(text), " ")
            Return text
        End Function
    End Structure

    ''' <summary>
    ''' One signal line of a toy. loaded_order is its position in the file, which lets sort_toys
    ''' restore file order. prop_pin is the assigned pin number, or -1 when unassigned.
    ''' pin_name_index numbers repeated signal names, so each record has a unique NAME or NAME.n.
    ''' owner is the index of its group in toys.
    ''' </summary>
    Structure toy_pin_data
        Dim loaded_order As Integer
        Dim prop_pin As Integer
        Dim pin_name As String
        Dim pin_name_index As Integer
        Dim group_name As String
        Dim fpga_pin As String
        Dim owner As Integer
        Dim mode As pin_mode

        ''' <summary>
        ''' Builds the fixed-width row used by every listing. It holds the group name with its
        ''' duplicate suffix in 20 columns, the signal name with its index suffix in 20 columns,
        ''' then PIN_ and the FPGA pin in 12 columns. The group suffix is read through owner from
        ''' the module-level toys array.
        ''' </summary>
        Public Overrides Function ToString() As String
            Dim text As String
            text = group_name

            If toys(owner).duplicate <> 0 Then
                text &= "." & toys(owner).duplicate.ToString
            End If
            text += StrDup(20 - Len(text), " ")
            ' The function name serves as the accumulator here; the signal part and the FPGA part
            ' are appended to it below.
            ToString = text


            text = pin_name
            If pin_name_index <> 0 Then
                text &= "." & pin_name_index.ToString
            End If

            text += StrDup(20 - Len(text), " ")
            ToString &= text

            text = "PIN_" & fpga_pin
            text += StrDup(12 - Len(text), " ")
            ToString += text


        End Function

    End Structure

    ''' <summary>
    ''' Keys accepted by sort_toys; loaded_order puts the records back in the order they were read
    ''' from the file.
    ''' </summary>
    Enum sort_field
        pin_name = 0
        group_name = 1
        prop_pin = 2
        fpga_pin = 3
        loaded_order = 4
    End Enum
    ''' <summary>
    ''' Filters for list_toy_pins. by_signal and by_fpga match a substring, and the port modes
    ''' select assigned pins by their number range.
    ''' </summary>
    Enum list_mode
        all = 0
        prop_pin_used = 1
        by_signal = 2
        by_fpga = 3

        by_porta = 4
        by_portb = 5
        by_portc = 6
        by_portd = 7
        by_portx = 8

    End Enum
    Enum pin_mode
        unknown = 0
        input = 1
        output = 2
        bidir = 3
    End Enum

    ''' <summary>
    ''' Toy groups, indexed from 1 up to toy_count; toy_pins(i).owner holds these indexes.
    ''' </summary>
    Dim toys(150) As toy_info
    ''' <summary>
    ''' Scratch arrays filled by collect_related_pins. temp_list holds copies of a toy's assigned
    ''' records and locations holds their positions in toy_pins, so shuffle_pins can read the old
    ''' pins while it writes the new ones.
    ''' </summary>
    Dim temp_list(200) As toy_pin_data
    Dim locations(200) As Integer

    ''' <summary>
    ''' Number of records in toy_pins; slots above it are not read.
    ''' </summary>
    Public toy_pin_count As Integer
    Public toy_count As Integer
    ''' <summary>
    ''' Counts rebuilt by each collect_pin_lists call. The per-port usage counters count used
    ''' entries by number range, and the reserved Pa28-Pa31 are included in porta_usage.
    ''' </summary>
    Public free_pin_count As Integer
    Public used_pin_count As Integer
    ''' <summary>
    ''' Number of entries that collect_related_pins placed in temp_list and locations.
    ''' </summary>
    Dim list_length As Integer
    Public porta_usage As Integer
    Public portb_usage As Integer
    Public portc_usage As Integer
    Public portd_usage As Integer
    Public portx_usage As Integer


    ''' <summary>
    ''' Results of get_parameters. Each *_count is the number of entries in the matching *_list,
    ''' which is filled from index 1. t holds toy indexes, s holds signal positions, f holds FPGA
    ''' positions in toy_pins, p holds pin numbers, n holds plain numbers and u holds unrecognised
    ''' tokens. myswitch is -1 by default, 1 after a + token and 0 after a - token.
    ''' </summary>
    Public p_count As Integer
    Public s_count As Integer
    Public f_count As Integer
    Public t_count As Integer
    Public u_count As Integer
    Public n_count As Integer
    Public myswitch As Integer

    ''' <summary>
    ''' Holds the result of each classifier call inside get_parameters.
    ''' </summary>
    Private q As Integer

    ''' <summary>
    ''' Shared output buffer for messages and listings; callers read it, and gen_spin_file clears it
    ''' so it can capture the memory map.
    ''' </summary>
    Public result As New System.Text.StringBuilder

    ''' <summary>
    ''' Toy signal records, indexed from 1 up to toy_pin_count. sort_toys reorders them in place, so
    ''' any position looked up earlier must be looked up again after a sort.
    ''' </summary>
    Public toy_pins(1500) As toy_pin_data
    Public free_pin_list(150) As Integer
    Public used_pin_list(150) As Integer
    ''' <summary>
    ''' Set to 1 by get_parameters when a bare * token is present, meaning all remaining pins.
    ''' </summary>
    Public all_remaining As Integer

    ''' <summary>
    ''' Fixed capacities: t_list takes up to 5 toy references and each of the other lists up to 15
    ''' entries.
    ''' </summary>
    Public t_list(5) As Integer
    Public s_list(15) As Integer
    Public f_list(15) As Integer
    Public p_list(15) As Integer
    Public u_list(15) As String
    Public n_list(15) As Integer

    ''' <summary>
    ''' Loads a .toys file into toys and toy_pins after clearing both. Each nonblank line is
    ''' uppercased and split on spaces and tabs. [TOY] NAME starts a group in which each pin line
    ''' adds one pin. [TOYS] NAME starts a group of identical one-pin parts in which each line adds
    ''' one to qty. Any other line is SIGNAL FPGAPIN. Returns False when the file cannot be opened
    ''' or an FPGA pin repeats, and the records read up to that point stay loaded.
    ''' </summary>
    Public function get_toys(tf as string) as boolean
        dim header As string=""
        Dim toys_flag As Boolean
        Dim pin_count As Integer
        ' Clearing comes before the open, so a file that fails to open still leaves no toys
        ' loaded.
        clear_all_toys
        Dim file_num = FreeFile()

        ' The extension is added only when it is missing, so NAME and NAME.toys open the same
        ' file.
        If Not tf.EndsWith(".toys") Then
            tf &= ".toys"
        End If

        Try
            FileOpen(file_num, tf, OpenMode.Input)
        Catch ex As Exception
            result.AppendLine(ex.Message)
            return false
        End Try

        Dim line As String
        Dim l As Array
        Do Until EOF(file_num)
            ' Uppercasing the whole line lets names, signals and FPGA pins match the uppercased
            ' lookups in is_toy, is_signal and is_valid_fpga.
            line = LineInput(file_num).Trim
            line = UCase(line)

            If line <> "" Then
                ' Empty entries are dropped, so runs of spaces and tabs count as one separator.
                l = line.Split(New String() {" ", vbTab}, StringSplitOptions.RemoveEmptyEntries)

                ' Tokens after the second are joined back into l(2), each followed by a space, so
                ' [TOY] LED RED STATUS keeps "RED STATUS " as its description.
                If l.Length > 2 Then
                    Dim t = ""
                    For i = 2 To l.Length - 1
                        t &= l(i) + " "
                    Next
                    l(2) = t
                End If

                If l(0) = "[TOY]" Then

                    ' Counts the earlier groups with the same name into slot toy_count + 1, which
                    ' the new group is about to take. A third LED group therefore gets duplicate
                    ' 2.
                    For i = 1 To toy_count
                        If toys(i).name = l(1) Then
                            toys(toy_count + 1).duplicate += 1
                        End If
                    Next

                    ' A [TOY] group restarts pin_count at 0, and each pin line adds one below.
                    toys_flag = False
                    pin_count = 0

                    toy_count += 1
                    toys(toy_count).name = l(1)
                    If l.Length > 2 Then
                        toys(toy_count).description = l(2)
                    End If
                    ' header becomes the group_name of every pin line that follows, until the next
                    ' group line.
                    header = l(1)
                Else

                    ' A [TOYS] group sets pin_count to 1 and never increments it, so each of its
                    ' parts behaves as a one-pin toy; no duplicate number is counted for it.
                    If l(0) = "[TOYS]" Then
                        toys_flag = True
                        pin_count = 1

                        header = l(1)
                        toy_count += 1
                        toys(toy_count).name = l(1)
                        If l.Length > 2 Then
                            toys(toy_count).description = l(2)
                        End If
                    Else

                        ' In a [TOYS] group each pin line is one more part; for a [TOY] group qty
                        ' stays 1.
                        If toys_flag = True Then
                            toys(toy_count).qty = toys(toy_count).qty + 1
                        Else
                            toys(toy_count).qty = 1

                        End If

                        ' Uses the same look-ahead as for toy names: the next record's
                        ' pin_name_index becomes the count of earlier records with this signal
                        ' name, so the second CLK line becomes CLK.1.
                        For i = 1 To toy_pin_count
                            If toy_pins(i).pin_name = l(0) Then
                                toy_pins(toy_pin_count + 1).pin_name_index += 1
                            End If
                        Next

                        ' An FPGA pin may appear only once in the whole file. The first repeat
                        ' ends the load and reports the clashing record together with the line
                        ' that caused it.
                        For ix = 1 To toy_pin_count
                            If toy_pins(ix).fpga_pin = l(1) Then
                                result.AppendLine("FPGA pin already assigned")
                                result.AppendLine(toy_pins(ix).ToString)
                                result.AppendLine(":" & line)
                                result.AppendLine("toy_count = " & toy_count.ToString)
                                result.AppendLine("Toy pin count = " & toy_pin_count.ToString)

                                result.AppendLine(":" + l(0))
                                result.AppendLine(":" + l(1))
                                FileClose(file_num)
                                Return False
                            End If
                        Next


                        ' Each new record starts unassigned (prop_pin -1), with loaded_order equal
                        ' to its load position.
                        toy_pin_count += 1
                        toy_pins(toy_pin_count).loaded_order = toy_pin_count
                        toy_pins(toy_pin_count).group_name = header
                        toy_pins(toy_pin_count).pin_name = (l(0))
                        toy_pins(toy_pin_count).fpga_pin = l(1)
                        toy_pins(toy_pin_count).owner = toy_count
                        toy_pins(toy_pin_count).prop_pin = -1

                        If toys_flag = False Then
                            pin_count += 1
                        End If
                        toys(toy_count).pin_count = pin_count

                    End If
                End If


            End If

        Loop
        FileClose(file_num)
        ' The name is recorded here so save_pins can write it into its loadtoys line.
        result.AppendLine("""" & tf & """ loaded Ok.")
        Module1.toy_filename = tf
        return True
    End function


    ''' <summary>
    ''' With no argument, lists one summary row per toy in load order. Each row has the name with
    ''' its duplicate suffix and * qty padded to 16 columns, the pin count such as 4P padded to 5,
    ''' then the description. When px has exactly two entries and the second names a toy, it lists
    ''' that toy's pins numbered #1, #2 and so on. A name that is_toy does not find falls back to
    ''' the summary.
    ''' </summary>
    Public Sub available_toys(Optional ByVal px() As String = Nothing)


        Dim group_name As String
        Dim line As String
        Dim pin_count As String
        Dim index As Integer
        Dim pin_number As Integer


        ' Sorting by loaded_order makes the per-toy pin listing follow file order.
        sort_toys(sort_field.loaded_order)

        If toy_count = 0 Then
            result.AppendLine("No toys to list")
            Exit Sub
        End If

        ' index -1 selects the summary listing.
        index = -1
        If Not IsNothing(px) Then
            If px.Length = 2 Then
                index = is_toy(px(1))
            End If
        End If

        If index = -1 Then
            For i = 1 To toy_count
                group_name = toys(i).name
                If toys(i).duplicate <> 0 Then
                    group_name = group_name & "." & toys(i).duplicate.ToString & " "
                End If

                If toys(i).qty > 1 Then
                    group_name = group_name & " * " & toys(i).qty.ToString
                End If

                ' A [TOYS] group of eight parts shows as LEDS * 8 padded to 16 columns, followed
                ' by 1P.
                group_name += StrDup(16 - Len(group_name), " ")

                pin_count = toys(i).pin_count.ToString & "P"
                pin_count += StrDup(5 - Len(pin_count), " ")

                group_name += pin_count

                result.Append(group_name)
                result.AppendLine(toys(i).description)
            Next
        Else
            ' owner holds the toy index that is_toy returned, so this picks out exactly that
            ' group's pins.
            For i = 1 To toy_pin_count
                If toy_pins(i).owner = index Then
                    pin_number += 1
                    line = "#" & pin_number.ToString
                    line += StrDup(5 - Len(line), " ")
                    result.AppendLine(line & toy_pins(i).ToString)
                End If
            Next

        End If


    End Sub

    ''' <summary>
    ''' Sorts toy_pins by sf and prints each record the list mode selects, prefixed with its pin
    ''' from port_pin. by_signal and by_fpga match the uppercased pattern as a substring, so CLK
    ''' also finds SYSCLK. The port modes take assigned pins by number range: Port B is 32-63 and
    ''' Port X is 1000 and up.
    ''' </summary>
    Public Sub list_toy_pins(ByVal sf As sort_field, ByVal lm As list_mode, Optional ByVal pattern As String = "")
        Dim use As Boolean
        Dim flag1 As Boolean
        Dim flag2 As Boolean
        Dim flag3 As Boolean
        Dim flag4 As Boolean


        sort_toys(sf)

        For i = 1 To toy_pin_count
            Select Case lm
                Case pin_manager.list_mode.all
                    use = True
                Case pin_manager.list_mode.by_signal
                    use = (toy_pins(i).pin_name.Contains(UCase(pattern)))
                Case pin_manager.list_mode.by_fpga
                    use = (toy_pins(i).fpga_pin.Contains(UCase(pattern)))
                Case pin_manager.list_mode.prop_pin_used
                    use = (toy_pins(i).prop_pin <> -1)
                Case pin_manager.list_mode.by_porta
                    use = (toy_pins(i).prop_pin <> -1) And (toy_pins(i).prop_pin < 32)
                Case pin_manager.list_mode.by_portb
                    use = (toy_pins(i).prop_pin <> -1) And (toy_pins(i).prop_pin > 31) And (toy_pins(i).prop_pin < 64)
                Case pin_manager.list_mode.by_portc
                    use = (toy_pins(i).prop_pin <> -1) And (toy_pins(i).prop_pin > 63) And (toy_pins(i).prop_pin < 96)
                Case pin_manager.list_mode.by_portd
                    use = (toy_pins(i).prop_pin <> -1) And (toy_pins(i).prop_pin > 95) And (toy_pins(i).prop_pin < 128)
                Case pin_manager.list_mode.by_portx
                    use = (toy_pins(i).prop_pin <> -1) And (toy_pins(i).prop_pin > 999)

            End Select

            If use Then
                ' When sorted by pin, a ":" line is printed once before the first selected pin
                ' above 31, 63, 95 and 999, marking where each port begins; unassigned records
                ' (-1) sort ahead of all markers.
                If sf = pin_manager.sort_field.prop_pin Then
                    If toy_pins(i).prop_pin > 31 And flag1 = False Then
                        flag1 = True

                        result.AppendLine(":")
                    End If

                    If toy_pins(i).prop_pin > 63 And flag2 = False Then
                        flag2 = True

                        result.AppendLine(":")
                    End If

                    If toy_pins(i).prop_pin > 95 And flag3 = False Then
                        flag3 = True

                        result.AppendLine(":")
                    End If

                    If toy_pins(i).prop_pin > 999 And flag4 = False Then
                        flag4 = True

                        result.AppendLine(":")
                    End If

                End If

                result.AppendLine(port_pin(toy_pins(i).prop_pin) & toy_pins(i).ToString)
            End If
        Next


    End Sub


    ''' <summary>
    ''' Bubble sort of toy_pins(1..toy_pin_count) in place, repeating passes until a pass makes no
    ''' swap. Only strictly greater pairs are swapped, so records with equal keys keep their
    ''' relative order. Sorting by prop_pin puts unassigned (-1) records first. Signal names are
    ''' compared with their .n suffix attached. With zero or one record the inner loop does not run
    ''' and one pass ends the sort.
    ''' </summary>
    Public Sub sort_toys(ByVal sf As sort_field)
        Dim flag As Boolean
        Dim greater As Boolean
        Dim str1 As String
        Dim str2 As String

        Dim temp As toy_pin_data

        Do
            flag = False

            For i = 1 To toy_pin_count - 1

                Select Case sf
                    Case sort_field.group_name

                        greater = (toy_pins(i).group_name > toy_pins(i + 1).group_name)

                    ' Example: CLK and CLK.1 compare as "CLK" < "CLK.1", so the first-loaded CLK
                    ' stays ahead.
                    Case sort_field.pin_name
                        str1 = toy_pins(i).pin_name
                        If toy_pins(i).pin_name_index <> 0 Then
                            str1 &= "." & toy_pins(i).pin_name_index.ToString
                        End If

                        str2 = toy_pins(i + 1).pin_name
                        If toy_pins(i + 1).pin_name_index <> 0 Then
                            str2 &= "." & toy_pins(i + 1).pin_name_index.ToString
                        End If

                        greater = (str1 > str2)

                    Case sort_field.prop_pin
                        greater = (toy_pins(i).prop_pin > toy_pins(i + 1).prop_pin)

                    Case sort_field.fpga_pin
                        greater = (toy_pins(i).fpga_pin > toy_pins(i + 1).fpga_pin)

                    Case sort_field.loaded_order
                        greater = (toy_pins(i).loaded_order > toy_pins(i + 1).loaded_order)

                End Select

                If greater = True Then
                    temp = toy_pins(i)
                    toy_pins(i) = toy_pins(i + 1)
                    toy_pins(i + 1) = temp
                    flag = True
                End If

            Next

        Loop Until flag = False

    End Sub

    ''' <summary>
    ''' Positional form of the add command. px(1) names a toy or a signal, an optional px(2) is the
    ''' start pin, and a last token of * or *n asks for all of the toy's pins or n of them. Without
    ''' a start pin the first free pin is used. Records are placed in signal-name order on
    ''' consecutive entries of the free list, beginning at the start pin.
    ''' </summary>
    Public Function add_pin3(ByVal px() As String) As Boolean

        Dim A As Integer = -1
        Dim pin_name_index As Integer = -1
        Dim start_pin As Integer = -1
        Dim index(50) As Integer
        Dim free_start As Integer
        Dim repeats As Integer

        Dim flag As Boolean
        Dim t As Integer
        Dim temp As Integer
        Dim p1, p2 As Integer

        ' Sorting before any lookup keeps the positions returned by is_signal valid for the writes
        ' below.
        sort_toys(sort_field.loaded_order)

        If toy_pin_count = 0 Then
            result.AppendLine("No toys to play with.")
            Return False
        End If

        If px.Length = 1 Then
            result.AppendLine("Incomplete command")
            Return False
        End If

        collect_pin_lists()

        If free_pin_count = 0 Then
            result.AppendLine("No free pins.")
            Return False
        End If


        A = is_toy(px(1))
        pin_name_index = is_signal(px(1))


        ' Default start pin, replaced below by any explicit pin.
        start_pin = free_pin_list(1)

        If px.Length > 2 Then

            ' A lone * asks for every remaining pin. 99 works as "all" because repeats is later
            ' capped at the number of unplaced records.
            If px(px.Length - 1) = "*" Then
                repeats = 99
                If px.Length = 3 Then
                    start_pin = free_pin_list(1)
                End If

                If px.Length = 4 Then
                    start_pin = get_pin_number(px(2))
                End If

            Else
                ' *n makes n the repeat count; get_bit_number returns -1 for a non-numeric count
                ' such as *X.
                If Mid(px(px.Length - 1), 1, 1) = "*" Then
                    repeats = get_bit_number(Mid(px(px.Length - 1), 2, 10))

                    If px.Length = 3 Then
                        start_pin = free_pin_list(1)
                    End If

                    If px.Length = 4 Then
                        start_pin = get_pin_number(px(2))
                    End If
                Else
                    ' Three tokens without a star means px(2) must be a pin; otherwise start_pin
                    ' is -1 and the command fails below.
                    start_pin = get_pin_number(px(2))
                End If

            End If

        End If

        If local_debug Then
            result.AppendLine("Selected toy = " & A.ToString)
            result.AppendLine("Selected signal = " & pin_name_index.ToString)
            result.AppendLine("Start pin = " & start_pin.ToString)
            result.AppendLine("repeats = " & repeats.ToString)
        End If

        ' A toy match takes priority over a signal match for the same name. When neither matches,
        ' the message depends on which lookup failed.
        If A <> -1 And start_pin <> -1 Then

            If local_debug Then
                If toys(A).pin_count > 1 Then
                    result.AppendLine("Add whole toy")
                End If

                If toys(A).pin_count = 1 Then
                    result.AppendLine("Add part of toy")
                End If
            End If


        Else
            If pin_name_index <> -1 And start_pin <> -1 Then
                result.AppendLine("Add toys signal")

            Else
                If start_pin = -1 Then
                    If local_debug = True Then
                        result.AppendLine("Bad port bit number")
                    End If
                    Return False
                End If

                If pin_name_index = -1 Then
                    result.AppendLine("Bad signal name " & Chr(34) & px(1) & Chr(34))
                    Return False
                End If

                result.AppendLine("Error")
                Return False

            End If
        End If

        ' A signal that already has a pin is refused rather than moved; it has to be removed
        ' first.
        If pin_name_index <> -1 Then
            If toy_pins(pin_name_index).prop_pin <> -1 Then
                result.AppendLine(toy_pins(pin_name_index).pin_name & " already allocated.")
                result.AppendLine(port_pin(toy_pins(pin_name_index).prop_pin) & toy_pins(pin_name_index).ToString)
                Return False
            End If

        End If

        ' used_pin_list includes the reserved Pa28-Pa31, so an explicit start pin there is refused
        ' as well.
        For i = 1 To used_pin_count
            If start_pin = used_pin_list(i) Then
                result.AppendLine(port_pin(used_pin_list(i)).Trim & " is already used.")
                Return False
            End If
        Next

        ' Single-signal path: only the named record gets the start pin, and the toy placement
        ' below is skipped.
        If A = -1 And pin_name_index <> -1 Then
            toy_pins(pin_name_index).prop_pin = start_pin

            result.AppendLine(port_pin(toy_pins(pin_name_index).prop_pin) & toy_pins(pin_name_index).ToString)
            Return True
        End If

        ' Collects the positions of the toy's unplaced records into index(1..t), so t is the
        ' number still waiting for a pin.
        t = 0
        For i = 1 To toy_pin_count
            If toy_pins(i).owner = A And toy_pins(i).prop_pin = -1 Then
                t += 1
                index(t) = i
            End If
        Next

        If t = 0 And toys(A).pin_count > 1 Then
            result.AppendLine(emsg & "All pins already connected")

        End If

        ' Bubble sorts those positions by signal name so pins are handed out in string order. D0,
        ' D1, D10 and D2, for example, take consecutive pins in that order.
        Do
            flag = False
            For i = 1 To t - 1
                p1 = index(i)
                p2 = index(i + 1)
                If toy_pins(p1).pin_name > toy_pins(p2).pin_name Then
                    temp = index(i)
                    index(i) = index(i + 1)
                    index(i + 1) = temp
                    flag = True
                End If
            Next
        Loop Until (flag = False)


        ' Finds the start pin's position in the free list. Placement then walks the free list from
        ' there, so used and reserved pins are skipped.
        For i = 1 To free_pin_count
            If start_pin = free_pin_list(i) Then
                free_start = i
                Exit For
            End If
        Next

        ' Caps the repeat count at the number of unplaced records, so the 99 from * becomes t.
        If repeats > t Then
            repeats = t
        End If

        result.AppendLine("Pins to place = " & t.ToString)
        result.AppendLine("free pins from start pin = " & (free_pin_count - free_start + 1).ToString)
        result.AppendLine("free pins = " & free_pin_count.ToString)
        result.AppendLine("Free pin index = " & free_start.ToString)

        ' With no repeat count (0), t stays the number of unplaced records and the whole toy is
        ' placed.
        If repeats <> 0 Then
            t = repeats
        End If

        ' Limits t to the free entries from free_start to the end, inclusive. With 10 free pins
        ' and free_start 8, three entries remain, so t becomes 3.
        If t > free_pin_count - free_start Then
            t = free_pin_count - free_start + 1
            result.AppendLine("Limited pins available")
        End If

        For i = 1 To t
            toy_pins(index(i)).prop_pin = free_pin_list(free_start)
            result.Append(port_pin(free_pin_list(free_start)))
            result.AppendLine(toy_pins(index(i)).ToString)
            free_start += 1
            ' A one-pin toy with no explicit count places only one record per command, so a [TOYS]
            ' group is placed one part at a time.
            If toys(A).pin_count = 1 And repeats = 0 Then
                Exit For
            End If
        Next

        If t = 0 Then
            result.AppendLine("No pins to place")
            Return False
        End If

        Return True

    End Function


    ''' <summary>
    ''' Order-free form of the add command. Each token is tried as a signal, a toy, a start pin, an
    ''' FPGA pin (PIN_xx) and a *n repeat count, and the first match of each kind is kept. An FPGA
    ''' pin stands in for a signal name, and naming both is a conflict. A toy with no count places
    ''' pin_count records, so a multi-pin toy goes in whole and a [TOYS] group goes in one part per
    ''' command.
    ''' </summary>
    Public Function add_pin2(ByVal px() As String) As Boolean

        Dim repeat_all As Boolean
        Dim flag As Boolean

        Dim index(50) As Integer

        Dim t, p1, p2 As Integer

        sort_toys(sort_field.loaded_order)

        If toy_pin_count = 0 Then
            result.AppendLine("No toys to play with.")
            Return False
        End If

        If px.Length = 1 Then
            result.AppendLine("Incomplete command")
            Return False
        End If

        collect_pin_lists()

        If free_pin_count = 0 Then
            result.AppendLine("No free pins.")
            Return False
        End If

        Dim t_ = -1
        Dim t_ref = -1
        Dim sp = -1
        Dim fpga_ref = -1
        Dim repeats = -1

        repeat_all = False

        For i = 1 To px.Length - 1

            If t_ = -1 Then t_ = is_signal(px(i))
            If t_ref = -1 Then t_ref = is_toy(px(i))
            If sp = -1 Then sp = get_pin_number(px(i))
            If fpga_ref = -1 Then fpga_ref = is_valid_fpga(px(i))
            If repeats = -1 Then repeats = get_repeats(px(i))
            If px(i) = "*" Then
                repeat_all = True
            End If

        Next


        ' Only a start pin in the Port B range is checked here, and only against the portb
        ' setting.
        If sp > 31 And sp < 64 Then
            If portb = 0 Then
                If local_debug Then
                    result.AppendLine("sp= " & sp.ToString)
                    result.AppendLine("portb=" & portb.ToString)
                End If
                result.AppendLine("PortB not enabled")
                Return False

            End If
        End If


        ' Falls back to the first free pin when no token was a pin.
        If sp = -1 Then sp = free_pin_list(1)

        If repeat_all Then
            repeats = 99
        End If

        If local_debug Then

            If t_ref <> -1 Then
                result.Append("Selected toy = " & t_ref.ToString & " : ")
                result.AppendLine(toys(t_ref).name)
            End If

            If t_ <> -1 Then
                result.Append("Selected signal = " & t_.ToString & " : ")
                result.AppendLine(toy_pins(t_).pin_name)
            End If

            If sp <> -1 Then
                result.Append("Start pin = " & sp.ToString & " : ")
                result.AppendLine(port_pin(sp))
            End If


            If fpga_ref <> -1 Then
                result.Append("Selected FPGA = " & fpga_ref.ToString & " : ")
                result.AppendLine(toy_pins(fpga_ref).fpga_pin)
            End If

            If repeat_all Then
                result.AppendLine("Connect all = " & repeat_all.ToString)
            End If

            If repeats <> -1 Then
                result.AppendLine("repeat = " & repeats.ToString)
            End If


        End If


        ' A signal name and an FPGA pin each identify one record, so giving both is refused even
        ' when they name the same record.
        If t_ <> -1 And fpga_ref <> -1 Then
            result.AppendLine("Dual reference conflict")
            Return False
        End If

        ' fpga_ref is a position in toy_pins, just like t_, so it can take the place of a missing
        ' signal name.
        If fpga_ref <> -1 Then
            If t_ = -1 Then
                t_ = fpga_ref
            End If

        End If

        If sp = -1 Then sp = free_pin_list(1)

        If t_ref <> -1 And sp <> -1 Then
            ' The default count for a toy is its pin_count: all pins of a [TOY] group, or one part
            ' of a [TOYS] group.
            If repeats = -1 Then
                If t_ref <> -1 Then
                    repeats = toys(t_ref).pin_count
                End If
            End If
            If local_debug Then

                If toys(t_ref).pin_count > 1 Then
                    result.AppendLine("Add whole toy")
                End If

                If toys(t_ref).pin_count = 1 Then
                    result.AppendLine("Add part of toy")
                End If
            End If

        Else
            If t_ <> -1 And sp <> -1 Then
                result.AppendLine("Add toys signal")

            Else
                If sp = -1 Then
                    If local_debug Then
                        result.AppendLine("Bad or no port bit number supplied")

                    End If
                    Return False
                End If
                If t_ = -1 Then
                    result.AppendLine("Bad signal name " & Chr(34) & px(1) & Chr(34))
                    Return False
                End If

                result.AppendLine("Error")
                Return False

            End If
        End If

        If t_ <> -1 Then
            If toy_pins(t_).prop_pin <> -1 Then
                result.AppendLine(toy_pins(t_).pin_name & " already allocated.")
                result.AppendLine(port_pin(toy_pins(t_).prop_pin) & toy_pins(t_).ToString)
                Return False
            End If
        End If

        For i = 1 To used_pin_count
            If sp = used_pin_list(i) Then
                result.AppendLine(port_pin(used_pin_list(i)).Trim & " is already used.")
                Return False
            End If
        Next

        If t_ref = -1 And t_ <> -1 Then
            toy_pins(t_).prop_pin = sp

            result.AppendLine(port_pin(toy_pins(t_).prop_pin) & toy_pins(t_).ToString)
            Return True
        End If


        ' From here on the placement matches add_pin3: gather the toy's unplaced records, order
        ' them by name, then walk the free list from the start pin.
        t = 0
        For i = 1 To toy_pin_count
            If toy_pins(i).owner = t_ref And toy_pins(i).prop_pin = -1 Then
                t += 1
                index(t) = i
            End If
        Next

        If t = 0 And toys(t_ref).pin_count > 1 Then
            result.AppendLine(emsg & "All pins already connected")
        End If


        Do
            flag = False
            For i = 1 To t - 1
                p1 = index(i)
                p2 = index(i + 1)
                If toy_pins(p1).pin_name > toy_pins(p2).pin_name Then
                    Dim temp = index(i)
                    index(i) = index(i + 1)
                    index(i + 1) = temp
                    flag = True
                End If
            Next
        Loop Until flag = False

        Dim start As Integer
        For i = 1 To free_pin_count
            If sp = free_pin_list(i) Then
                start = i
                Exit For
            End If
        Next

        If repeats > t Then
            repeats = t
        End If

        If local_debug Then
            result.AppendLine("Pins to place = " & t.ToString)
            result.AppendLine("free pins from start pin = " & (free_pin_count - start + 1).ToString)
            result.AppendLine("free pins = " & free_pin_count.ToString)
            result.AppendLine("Free pin index = " & start.ToString)
        End If

        If repeats <> 0 Then
            t = repeats
        End If


        ' Same inclusive limit as in add_pin3: t is cut to the free entries left from start to the
        ' end of the list.
        If t > free_pin_count - start Then
            t = free_pin_count - start + 1
            result.AppendLine("Limited pins available")

        End If

        For i = 1 To t
            toy_pins(index(i)).prop_pin = free_pin_list(start)
            result.Append(port_pin(free_pin_list(start)))
            result.AppendLine(toy_pins(index(i)).ToString)
            start += 1
            If toys(t_ref).pin_count = 1 And repeats = 0 Then
                Exit For
            End If
        Next

        If t = 0 Then
            result.AppendLine("No pins to place")
            Return False
        End If

        Return True

    End Function

    ''' <summary>
    ''' Add command built on get_parameters, which classifies every token; the first toy, signal,
    ''' FPGA pin, pin and number found are used. Resolution and placement follow the rules of
    ''' add_pin2, with a plain number n as the count and a bare * meaning all remaining pins.
    ''' Example: add LEDS PA0 4 on an eight-part [TOYS] group places four parts, in name order, on
    ''' the first four free pins from Pa0.
    ''' </summary>
    Public Function add_pin(ByVal px() As String) As Boolean
        Dim index(50) As Integer
        Dim flag As Boolean
        Dim t, p1, p2 As Integer

        sort_toys(sort_field.loaded_order)

        If toy_pin_count = 0 Then
            result.AppendLine("No toys to play with.")
            Return False
        End If

        If px.Length = 1 Then
            result.AppendLine("Incomplete command")
            Return False
        End If

        collect_pin_lists()

        If free_pin_count = 0 Then
            result.AppendLine("No free pins.")
            Return False

        End If

        Dim t_idx = -1
        Dim s_idx = -1
        Dim p_idx = -1
        Dim f_idx = -1
        Dim n_idx = -1

        ' Fills the shared *_list arrays; index 1 of each holds the first token of that kind.
        get_parameters(px)

        If t_count <> 0 Then t_idx = t_list(1)
        If p_count <> 0 Then p_idx = p_list(1)
        If f_count <> 0 Then f_idx = f_list(1)
        If s_count <> 0 Then s_idx = s_list(1)
        If n_count <> 0 Then n_idx = n_list(1)

        If p_idx > 31 And p_idx < 64 Then
            If portb = 0 Then
                If local_debug Then
                    result.AppendLine("sp= " & p_idx.ToString)
                    result.AppendLine("portb=" & portb.ToString)
                End If
                result.AppendLine("PortB not enabled")
                Return False

            End If
        End If


        If p_idx = -1 Then p_idx = free_pin_list(1)

        ' A bare * overrides any number given and is capped below at the number of unplaced
        ' records.
        If all_remaining <> 0 Then
            n_idx = 99
        End If

        If local_debug Then
            If t_idx <> -1 Then
                result.Append("Selected toy = " & t_idx.ToString & " : ")
                result.AppendLine(toys(t_idx).name)
            End If

            If s_idx <> -1 Then
                result.Append("Selected signal = " & s_idx.ToString & " : ")
                result.AppendLine(toy_pins(s_idx).pin_name)
            End If

            If p_idx <> -1 Then
                result.Append("Start pin = " & p_idx.ToString & " : ")
                result.AppendLine(port_pin(p_idx))
            End If


            If f_idx <> -1 Then
                result.Append("Selected FPGA = " & f_idx.ToString & " : ")
                result.AppendLine(toy_pins(f_idx).fpga_pin)
            End If

            If all_remaining <> 0 Then
                result.AppendLine("All remaining = " & all_remaining.ToString)
            End If

            If n_idx <> -1 Then
                result.AppendLine("repeat = " & n_idx.ToString)
            End If

        End If


        If s_idx <> -1 And f_idx <> -1 Then
            result.AppendLine("Dual reference conflict")
            Return False
        End If

        If f_idx <> -1 Then
            If s_idx = -1 Then
                s_idx = f_idx
            End If

        End If

        If p_idx = -1 Then p_idx = free_pin_list(1)

        ' The count defaults to the toy's pin_count here, as in add_pin2.
        If t_idx <> -1 And p_idx <> -1 Then
            If n_idx = -1 Then
                If t_idx <> -1 Then
                    n_idx = toys(t_idx).pin_count
                End If
            End If
            If local_debug Then

                If toys(t_idx).pin_count > 1 Then
                    result.AppendLine("Add whole toy")
                End If
                If toys(t_idx).pin_count = 1 Then
                    result.AppendLine("Add part of toy")
                End If
            End If

        Else
            If s_idx <> -1 And p_idx <> -1 Then
                If local_debug Then
                    result.AppendLine("Add toys signal")
                End If

            Else
                If p_idx = -1 Then
                    If local_debug Then
                        result.AppendLine("Bad or no port bit number supplied")
                    End If
                    Return False
                End If
                If s_idx = -1 Then
                    result.AppendLine("Bad signal name " & Chr(34) & px(1) & Chr(34))
                    Return False
                End If

                result.AppendLine("Error")
                Return False

            End If
        End If

        If s_idx <> -1 Then
            If toy_pins(s_idx).prop_pin <> -1 Then
                result.AppendLine(toy_pins(s_idx).pin_name & " already allocated.")
                result.AppendLine(port_pin(toy_pins(s_idx).prop_pin) & toy_pins(s_idx).ToString)
                Return False
            End If
        End If

        For i = 1 To used_pin_count
            If p_idx = used_pin_list(i) Then
                result.AppendLine(port_pin(used_pin_list(i)).Trim & " is already used.")
                Return False
            End If
        Next

        ' No toy was named, so only the record picked by signal name or FPGA pin receives p_idx.
        If t_idx = -1 And s_idx <> -1 Then
            toy_pins(s_idx).prop_pin = p_idx

            result.AppendLine(port_pin(toy_pins(s_idx).prop_pin) & toy_pins(s_idx).ToString)
            Return True
        End If


        t = 0
        For i = 1 To toy_pin_count
            If toy_pins(i).owner = t_idx And toy_pins(i).prop_pin = -1 Then
                t += 1
                index(t) = i
            End If
        Next

        If t = 0 And toys(t_idx).pin_count > 1 Then
            result.AppendLine(emsg & "All pins already connected")
        End If

        Do
            flag = False
            For i = 1 To t - 1
                p1 = index(i)
                p2 = index(i + 1)
                If toy_pins(p1).pin_name > toy_pins(p2).pin_name Then
                    Dim temp = index(i)
                    index(i) = index(i + 1)
                    index(i + 1) = temp
                    flag = True
                End If
            Next
        Loop Until flag = False

        Dim start As Integer
        For i = 1 To free_pin_count
            If p_idx = free_pin_list(i) Then
                start = i
                Exit For
            End If
        Next

        If n_idx > t Then
            n_idx = t
        End If
        If local_debug Then
            result.AppendLine("Pins to place = " & t.ToString)
            result.AppendLine("free pins from start pin = " & (free_pin_count - start + 1).ToString)
            result.AppendLine("free pins = " & free_pin_count.ToString)
            result.AppendLine("Free pin index = " & start.ToString)
        End If

        ' A count of 0 leaves t at the number of unplaced records, so the whole toy is placed; a
        ' one-pin toy still stops after one record below.
        If n_idx <> 0 Then
            t = n_idx
        End If


        If t > free_pin_count - start Then
            t = free_pin_count - start + 1
            result.AppendLine("Limited pins available")

        End If

        For i = 1 To t
            ' Each record takes the next free-list entry, so consecutive records cross port
            ' boundaries and the reserved pins without gaps.
            toy_pins(index(i)).prop_pin = free_pin_list(start)
            result.Append(port_pin(free_pin_list(start)))
            result.AppendLine(toy_pins(index(i)).ToString)
            start += 1
            If toys(t_idx).pin_count = 1 And n_idx = 0 Then
                Exit For
            End If
        Next


        If t = 0 Then
            result.AppendLine("No pins to place")
            Return False
        End If

        Return True

    End Function

    ''' <summary>
    ''' Parses *n into n. A token without a leading *, a bare *, or a non-numeric tail gives -1.
    ''' Example: *4 gives 4.
    ''' </summary>
    Private Function get_repeats(ByVal x As String) As Integer
        If Trim(x) = "" Then Return -1
        If x.StartsWith("*") = False Then Return -1
        x = Mid(x, 2, 10)
        If Not is_number(x) Then Return -1
        Return get_bit_number(x)
    End Function
    ''' <summary>
    ''' Formats an internal pin number as port letter plus bit, padded to 8 characters: 5 is Pa5, 37
    ''' is Pb5, 70 is Pc6, 1002 is Px2 and -1 is " - ". Ranges are tested from the top down, so each
    ''' number falls into only its own port.
    ''' </summary>
    Public Function port_pin(ByVal pp As Integer) As String
        Dim s As String
        Dim t As Integer

        If pp >= 1000 Then
            t = pp - 1000
            s = "Px" & t.ToString
        Else
            If pp > 95 Then
                t = pp - 96
                s = "Pd" & t.ToString
            Else
                If pp > 63 Then
                    t = pp - 64
                    s = "Pc" & t.ToString
                Else
                    If pp > 31 Then
                        t = pp - 32
                        s = "Pb" & t.ToString
                    Else
                        s = "Pa" & pp.ToString

                    End If
                End If
            End If


        End If

        ' Without this, -1 would come out of the last branch as Pa-1.
        If pp = -1 Then s = " - "

        Return s & StrDup(8 - Len(s), " ")
    End Function

    ''' <summary>
    ''' Finds a signal record by NAME or NAME.n, ignoring case, and returns its current position in
    ''' toy_pins or -1. Without a dot the index is 0, so CLK finds only the first CLK and CLK.1
    ''' finds the second. Val reads the leading digits after the dot, so a non-numeric suffix gives
    ''' 0.
    ''' </summary>
    Public Function is_signal(ByVal x As String) As Integer
        Dim ix As Integer
        Dim pin_name_index As Integer


        ix = InStr(x, ".")

        If ix <> 0 Then
            pin_name_index = Val(Mid(x, ix + 1, 20))
            x = Mid(x, 1, ix - 1)

        End If
        x = UCase(x).Trim

        For i = 1 To toy_pin_count
            If x = toy_pins(i).pin_name And toy_pins(i).pin_name_index = pin_name_index Then
                Return i
            End If
        Next

        Return (-1)

    End Function

    ''' <summary>
    ''' Finds a toy group by NAME or NAME.n, matching both the group name and the duplicate number,
    ''' and returns its index in toys or -1. The search runs over toy_pins, so only a group with at
    ''' least one pin line can be found.
    ''' </summary>
    Public Function is_toy(ByVal x As String) As Integer

        Dim ix As Integer
        Dim pin_name_index As Integer

        ix = InStr(x, ".")

        If ix <> 0 Then
            pin_name_index = Val(Mid(x, ix + 1, 20))
            x = Mid(x, 1, ix - 1)
        End If
        x = UCase(x).Trim

        For i = 1 To toy_pin_count
            If x = toy_pins(i).group_name And toys(toy_pins(i).owner).duplicate = pin_name_index Then
                Return toy_pins(i).owner
            End If


        Next

        Return (-1)

    End Function

    ''' <summary>
    ''' Turns a pin token into an internal pin number, or -1. PAn, PBn, PCn and PDn take a bit from
    ''' 0 to 31 and add 0, 32, 64 or 96; PXn takes a bit from 0 to 7 and adds 1000. PA?, PB?, PC?,
    ''' PD? and PX? return the first free pin in that port, the B, C and D forms only when the port
    ''' is enabled. ? returns the first free pin if it is below 64. Example: pb5 gives 37 and px8
    ''' gives -1.
    ''' </summary>
    Public Function get_pin_number(ByVal x As String) As Integer
        Dim i As Integer
        Dim a As Integer
        Dim b As Integer
        Dim c As Integer
        Dim d As Integer
        Dim f As Integer

        Dim portb_enabled As Boolean
        Dim portc_enabled As Boolean
        Dim portd_enabled As Boolean

        ' A port counts as enabled through the single portb/portc/portd setting or, when asym_cogs
        ' is set, when any cog enables it.
        If asym_cogs = 0 Then
            If portb <> 0 Then portb_enabled = True
            If portc <> 0 Then portc_enabled = True
            If portd <> 0 Then portd_enabled = True

        Else
            For i = 0 To cogs - 1
                If asym_portb(i) <> 0 Then portb_enabled = True
                If asym_portc(i) <> 0 Then portc_enabled = True
                If asym_portd(i) <> 0 Then portd_enabled = True
            Next
        End If


        x = UCase(x).Trim

        ' Refreshes the free list for the ? forms; every call also rebuilds the shared free and
        ' used lists as a side effect.
        collect_pin_lists()

        If x = "" Then Return -1

        If x = "PA?" Then
            For i = 1 To free_pin_count
                If free_pin_list(i) < 32 Then
                    Return free_pin_list(i)
                End If
            Next
            Return -1
        End If

        ' For a disabled port the ? form falls through to the StartsWith test below, where ? is
        ' not a digit and -1 results.
        If x = "PB?" And portb_enabled Then
            For i = 1 To free_pin_count
                If free_pin_list(i) > 31 And free_pin_list(i) < 64 Then
                    Return free_pin_list(i)
                End If
            Next
            Return -1
        End If

        If x = "PC?" And portc_enabled Then
            For i = 1 To free_pin_count
                If free_pin_list(i) > 63 And free_pin_list(i) < 96 Then
                    Return free_pin_list(i)
                End If
            Next
            Return -1

        End If

        If x = "PD?" And portd_enabled Then
            For i = 1 To free_pin_count
                If free_pin_list(i) > 95 And free_pin_list(i) < 128 Then
                    Return free_pin_list(i)
                End If
            Next
            Return -1

        End If


        If x = "PX?" Then
            For i = 1 To free_pin_count
                If free_pin_list(i) >= 1000 Then
                    Return free_pin_list(i)
                End If
            Next
            Return -1

        End If

        If x = "?" Then
            If free_pin_count <> 0 Then
                If free_pin_list(1) < 64 Then
                    Return free_pin_list(1)

                End If
            End If
            Return -1
        End If


        If x.StartsWith("PA") Then
            a = get_bit_number(Mid(x, 3, 10))

            If a > 31 Then
                Return -1
            End If

            Return a
        End If

        If x.StartsWith("PB") Then
            b = get_bit_number(Mid(x, 3, 10))

            If b > 31 Then
                Return -1
            End If
            ' A -1 from a bad bit is passed back rather than offset, so PB with no digits still
            ' returns -1.
            If b <> -1 Then
                b += 32
            End If

            Return b
        End If

        If x.StartsWith("PC") Then
            c = get_bit_number(Mid(x, 3, 10))

            If c > 31 Then
                Return -1
            End If
            If c <> -1 Then
                c += 64
            End If

            Return c
        End If

        If x.StartsWith("PD") Then
            d = get_bit_number(Mid(x, 3, 10))

            If d > 31 Then
                Return -1
            End If
            If d <> -1 Then
                d += 96
            End If

            Return d
        End If

        If x.StartsWith("PX") Then
            f = get_bit_number(Mid(x, 3, 10))

            If f > 7 Then
                Return -1
            End If
            If f <> -1 Then
                f += 1000
            End If

            Return f
        End If

        Return -1


    End Function

    ''' <summary>
    ''' Accepts only a nonempty string of decimal digits after trimming and returns its value;
    ''' anything else, including a sign, gives -1. Example: 07 gives 7.
    ''' </summary>
    Public Function get_bit_number(ByVal x As String) As Integer
        Dim a As Integer


        x = UCase(x).Trim

        If x = "" Then Return -1

        For i = 1 To Len(x)
            Select Case Mid(x, i, 1)

                Case "0" To "9"

                Case Else
                    Return -1

            End Select

        Next i

        a = CInt(x)
        Return a

    End Function

    ''' <summary>
    ''' Variant of collect_pin_lists that reads only the single portb/portc/portd settings and
    ''' resets entries 0-71. It scans every number from 0 up to the top of the highest enabled port,
    ''' so enabling only Port D scans 0-127, B and C included. It then scans Port X and sorts each
    ''' number into the free or used list.
    ''' </summary>
    Public Sub collect_pin_lists2()
        Dim re As Boolean
        Dim i, j As Integer

        free_pin_count = 0
        used_pin_count = 0

        porta_usage = 0
        portb_usage = 0
        portc_usage = 0
        portd_usage = 0
        portx_usage = 0


        For i = 0 To 71
            free_pin_list(i) = -1
            used_pin_list(i) = -1
        Next

        Dim p1 As Integer = 31
        If portb <> 0 Then p1 = 63
        If portc <> 0 Then p1 = 95
        If portd <> 0 Then p1 = 127

        ' Pa28-Pa31 are marked used below whether or not a record holds them.
        For i = 0 To p1

            re = False
            For j = 1 To toy_pin_count
                If toy_pins(j).prop_pin = i Then
                    re = True
                    Exit For
                End If

            Next


            If i > 27 And i < 32 Then
                re = True
            End If

            If re = False Then
                free_pin_count += 1
                free_pin_list(free_pin_count) = i
            Else
                used_pin_count += 1
                used_pin_list(used_pin_count) = i
            End If

        Next

        For i = 1000 To 1007
            re = False
            For j = 1 To toy_pin_count
                If toy_pins(j).prop_pin = i Then
                    re = True
                    Exit For
                End If

            Next

            If re = False Then
                free_pin_count += 1
                free_pin_list(free_pin_count) = i
            Else
                used_pin_count += 1
                used_pin_list(used_pin_count) = i
            End If

        Next

        For i = 1 To used_pin_count
            If used_pin_list(i) < 32 Then porta_usage += 1
            If used_pin_list(i) > 999 Then portx_usage += 1

            If used_pin_list(i) > 31 And used_pin_list(i) < 64 Then portb_usage += 1
            If used_pin_list(i) > 63 And used_pin_list(i) < 96 Then portc_usage += 1
            If used_pin_list(i) > 95 And used_pin_list(i) < 128 Then portd_usage += 1
        Next

    End Sub


    ''' <summary>
    ''' Rebuilds free_pin_list and used_pin_list by testing every candidate pin number against every
    ''' record's prop_pin, so it has to run after assignments change and before the lists are read.
    ''' p1, p2 and p3 hold the Port B, C and D settings, or their sums over all cogs when asym_cogs
    ''' is set.
    ''' </summary>
    Public Sub collect_pin_lists()


        Dim p1 As Integer
        Dim p2 As Integer
        Dim p3 As Integer
        Dim re As Boolean
        Dim i, j As Integer


        If asym_cogs = 0 Then
            p1 = portb
            p2 = portc
            p3 = portd
        Else
            For i = 0 To cogs - 1
                p1 = p1 + asym_portb(i)
                p2 = p2 + asym_portc(i)
                p3 = p3 + asym_portd(i)
            Next

        End If

        free_pin_count = 0
        used_pin_count = 0

        porta_usage = 0
        portb_usage = 0
        portc_usage = 0
        portd_usage = 0
        portx_usage = 0

        ' Resetting entries 0-135 to -1 means every entry beyond the counts reads -1.
        For i = 0 To 135
            free_pin_list(i) = -1
            used_pin_list(i) = -1
        Next


        ' Port B, C and D numbers are scanned only when that port is enabled. With all enabled
        ' the free list runs 0-27, 32-127, then 1000-1007, which is 132 entries when nothing is
        ' assigned. Allocation takes consecutive entries, so four pins started at Pa26 land on
        ' Pa26, Pa27, Pb0 and Pb1.
        For i = 0 To 127
            If (i > 31 And i < 64 And p1 = 0) Or (i > 63 And i < 96 And p2 = 0) Or (i > 95 And p3 = 0) Then Continue For

            re = False
            For j = 1 To toy_pin_count
                If toy_pins(j).prop_pin = i Then
                    re = True
                    Exit For
                End If

            Next


            ' Pa28-Pa31 go to the used list even when no record holds them, so allocation never
            ' hands them out and porta_usage includes them.
            If i > 27 And i < 32 Then
                re = True
            End If

            If re = False Then
                free_pin_count += 1
                free_pin_list(free_pin_count) = i
            Else
                used_pin_count += 1
                used_pin_list(used_pin_count) = i
            End If

        Next

        ' Port X 1000-1007 is scanned whatever the port settings are, and it comes last in the
        ' free list, so sequential allocation reaches it only after every enabled port is full.
        For i = 1000 To 1007
            re = False
            For j = 1 To toy_pin_count
                If toy_pins(j).prop_pin = i Then
                    re = True
                    Exit For
                End If

            Next

            If re = False Then
                free_pin_count += 1
                free_pin_list(free_pin_count) = i
            Else
                used_pin_count += 1
                used_pin_list(used_pin_count) = i
            End If

        Next

        ' Per-port counts of the used entries, taken by number range.
        For i = 1 To used_pin_count
            If used_pin_list(i) < 32 Then porta_usage += 1
            If used_pin_list(i) > 999 Then portx_usage += 1

            If used_pin_list(i) > 31 And used_pin_list(i) < 64 Then portb_usage += 1
            If used_pin_list(i) > 63 And used_pin_list(i) < 96 Then portc_usage += 1
            If used_pin_list(i) > 95 And used_pin_list(i) < 128 Then portd_usage += 1
        Next

    End Sub

    ''' <summary>
    ''' Converts a comma-separated export into a file of pin lines, named by replacing the last four
    ''' characters of the input name with .toy, so pins.csv becomes pins.toy. Blank lines and lines
    ''' starting with # are skipped. For every other line, column 0 without brackets, padded to 20,
    ''' is written with column 2 without a PIN_ prefix; column 1 is ignored. Example: LED0,x,PIN_A1
    ''' becomes LED0, padding, four spaces and A1.
    ''' </summary>
    Public Function convert_csv(ByVal filename As String) As Boolean
        Dim file_num As Integer
        Dim spin_file_line As String

        file_num = FreeFile()
        Try
            FileOpen(file_num, filename, OpenMode.Input)
        Catch ex As Exception
            result.AppendLine(ex.Message)
            Return False
        End Try
        Dim line As String
        Dim l() As String

        Dim toy_filename = Mid(filename, 1, Len(filename) - 4) & ".toy"

        result.AppendLine("New file : " & toy_filename)

        Dim file_num_toy = FreeFile()
        Try
            FileOpen(file_num_toy, toy_filename, OpenMode.Output)
        Catch ex As Exception
            ' The input file is closed before returning when the output file cannot be opened.
            FileClose(file_num)
            result.AppendLine(ex.Message)
            Return False
        End Try


        Do Until EOF(file_num)

            line = LineInput(file_num).Trim

            If line.StartsWith("#") = False And line <> "" Then
                l = line.Split(","c)
                If l(0) <> "" Then
                    l(0) = l(0).Replace("[", "")
                    l(0) = l(0).Replace("]", "")

                    l(0) += StrDup(20 - Len(l(0)), " ")
                    If l(2).StartsWith("PIN_") Then
                        l(2) = l(2).Replace("PIN_", "")
                    End If

                    spin_file_line = l(0) & "    " & l(2) & vbCrLf
                    Print(file_num_toy, spin_file_line)
                End If

            End If

        Loop

        FileClose(file_num)
        FileClose(file_num_toy)

        result.AppendLine(filename & "converted Ok")

        Return True
    End Function


    ''' <summary>
    ''' Clears prop_pin on the records chosen by one argument or by a pin range, and reports how
    ''' many assigned pins were freed. With one argument it tries, in order: * for everything (after
    ''' a console y/n prompt), a signal name, a toy name, then a pin number, and the first match
    ''' wins. With two pin arguments every number between them is cleared, inclusively and in either
    ''' order, so pa30 pb1 clears 30 through 33.
    ''' </summary>
    Public Function remove_pins(ByVal px() As String) As Boolean
        Dim pins_removed As Integer
        Dim i, j, c As Integer
        Dim sn1 As Integer
        Dim pin_name As String


        If px.Length = 1 Then Return False

        sort_toys(sort_field.loaded_order)
        collect_pin_lists()

        If px.Length = 2 Then

            sn1 = is_signal(px(1))
            c = is_toy(px(1))
            i = get_pin_number(px(1))

            ' * is tested before the lookups, and only a console answer of y or Y goes ahead.
            If px(1) = "*" Then

                Console.Write("Remove ALL pins (y or n)? ")
                pin_name = Console.ReadLine
                If UCase(pin_name) <> "Y" Then Return False

                For j = 1 To toy_pin_count

                    If Not toy_pins(j).prop_pin = -1 Then
                        pins_removed += 1
                    End If

                    toy_pins(j).prop_pin = -1
                Next

                GoTo rem_pins_end
            End If

            If sn1 <> -1 Then
                For j = 1 To toy_pin_count
                    ' Compares against the stored name, which has no duplicate suffix, so a bare
                    ' name frees every duplicate of that signal. NAME.n frees the record is_signal
                    ' found.
                    If toy_pins(j).pin_name = UCase(px(1)) Or j = sn1 Then
                        If toy_pins(j).prop_pin <> -1 Then pins_removed += 1
                        toy_pins(j).prop_pin = -1

                    End If
                Next

                GoTo rem_pins_end
            End If


            ' A toy name clears every pin of that group.
            If c <> -1 Then
                For j = 1 To toy_pin_count
                    If toy_pins(j).owner = c Then

                        If toy_pins(j).prop_pin <> -1 Then pins_removed += 1
                        toy_pins(j).prop_pin = -1
                    End If
                Next

                GoTo rem_pins_end
            End If

            ' A pin token clears whichever records hold that number.
            If i <> -1 Then
                For j = 1 To toy_pin_count
                    If toy_pins(j).prop_pin = i Then
                        pins_removed += 1

                        toy_pins(j).prop_pin = -1
                    End If
                Next
                GoTo rem_pins_end
            End If

            ' Reaching here means no form matched, and i is -1 from the failed pin lookup.
            If i = -1 Then
                result.AppendLine("Bad pin number")
                Return False
            End If

            If sn1 = -1 Then
                result.AppendLine("bad signal name")
                Return False
            End If

        End If

' Every one-argument path jumps here. With two entries in px the range block below is skipped and
' only the count is reported.
rem_pins_end:

        If px.Length = 3 Then
            i = get_pin_number(px(1))
            j = get_pin_number(px(2))

            If (i <> -1) And (j <> -1) Then
                ' The loop steps by -1 when the end pin is lower, so pd0 pa5 walks downward and
                ' clears the same set.
                For a = i To j Step If(j < i, -1, 1)

                    For k = 1 To toy_pin_count
                        If toy_pins(k).prop_pin = a Then
                            pins_removed += 1

                            toy_pins(k).prop_pin = -1
                        End If

                    Next
                Next

            Else
                If i = -1 Then
                    result.AppendLine("Bad starting pin")
                    Return False
                End If
                If j = -1 Then
                    result.AppendLine("Bad end pin")
                    Return False
                End If
            End If
        End If

        result.AppendLine(pins_removed.ToString & " pins removed")

        Return True
    End Function


    ''' <summary>
    ''' Mirrors the records inside a pin range end for end: a record on pin j between p and q moves
    ''' to p + q - j. Example: flipping pa0 pa7 moves Pa2 to Pa5 and Pa5 to Pa2.
    ''' </summary>
    Public Function flip_pins(ByVal px() As String) As Boolean
        ' Positions in toy_pins of the records found in the first pass, filled from index 1.
        Dim pins_on_hold(64) As Integer
        Dim reps As Integer
        Dim i, j As Integer
        Dim p, q As Integer

        ' All records in the range are collected before any is moved, so a record moved onto a
        ' later pin in the range is not picked up twice.
        If px.Length = 3 Then
            p = get_pin_number(px(1))
            q = get_pin_number(px(2))
            If (p <> -1) And (q <> -1) Then
                For j = p To q Step If(q < p, -1, 1)
                    For i = 1 To toy_pin_count
                        If toy_pins(i).prop_pin = j Then
                            reps += 1
                            pins_on_hold(reps) = i
                            If local_debug Then
                                result.AppendLine(port_pin(j) & toy_pins(i).ToString)
                            End If

                        End If
                    Next
                Next

                ' The second pass hands out held records from the last one back, each to the mirror
                ' of its own pin in the range, so unassigned pins in the range are mirrored too.
                Do While reps > 0
                    toy_pins(pins_on_hold(reps)).prop_pin = p + q - toy_pins(pins_on_hold(reps)).prop_pin
                    result.AppendLine(port_pin(toy_pins(pins_on_hold(reps)).prop_pin) & " " & toy_pins(pins_on_hold(reps)).ToString)
                    reps -= 1
                Loop

            Else
                If p = -1 Then
                    result.AppendLine("bad start pin")
                    Return False
                End If
                If q = -1 Then
                    result.AppendLine("Bad end pin")
                    Return False
                End If
            End If

        Else
            result.AppendLine("Two pins required")
            Return False
        End If

        Return True
    End Function

    ''' <summary>
    ''' Exchanges the pins of the records found on two pin numbers, and both pins must be assigned.
    ''' If several records share a pin, the last one in toy_pins is used. Example: swapping pa1 pb3
    ''' puts the Pa1 record on Pb3 and the Pb3 record on Pa1.
    ''' </summary>
    Public Function swap_pins(ByVal px() As String) As Boolean
        Dim p1 As Integer = -1
        Dim p2 As Integer = -1
        Dim temp As Integer
        Dim i, j As Integer

        If px.Length = 3 Then
            i = get_pin_number(px(1))
            j = get_pin_number(px(2))
            If (i <> -1) And (j <> -1) Then
                For k = 1 To toy_pin_count
                    If toy_pins(k).prop_pin = i Then
                        p1 = k
                    End If
                    If toy_pins(k).prop_pin = j Then
                        p2 = k
                    End If
                Next

                If p1 = -1 Or p2 = -1 Then
                    result.AppendLine("Two active pins required")
                    Return False
                End If

                temp = toy_pins(p1).prop_pin
                toy_pins(p1).prop_pin = toy_pins(p2).prop_pin
                toy_pins(p2).prop_pin = temp

                result.Append(port_pin(toy_pins(p1).prop_pin))
                result.AppendLine(toy_pins(p1).ToString)

                result.Append(port_pin(toy_pins(p2).prop_pin))
                result.AppendLine(toy_pins(p2).ToString)

            Else
                If i = -1 Then
                    result.AppendLine("First pin invalid")
                    Return False
                End If
                If j = -1 Then
                    result.AppendLine("Second pins invalid")
                    Return False
                End If
            End If
        Else
            result.AppendLine("Two pins required")
            Return False
        End If

        Return True

    End Function

    ''' <summary>
    ''' Renumbers every assigned pin from 0 upward in current pin order, closing gaps: Pa3, Pa9, Pb0
    ''' become Pa0, Pa1, Pa2, skipping the reserved Pa28-Pa31. Unassigned records sort first and are
    ''' left alone. Port X pins sort last and are renumbered into the same low range.
    ''' </summary>
    Public Function compact_pins() As Boolean
        Dim p As Integer
        Dim reps As Integer
        Dim i As Integer
        Dim free_starter As Integer

        collect_pin_lists()
        sort_toys(sort_field.prop_pin)

        For i = 1 To toy_pin_count
            If Not toy_pins(i).prop_pin = -1 Then
                p = toy_pins(i).prop_pin
                ' Only records whose number actually changes are reported and counted in reps.
                If Not p = free_starter Then
                    result.Append(port_pin(p))
                    result.AppendLine(" changed to " & port_pin(free_starter))
                    reps += 1

                End If

                toy_pins(i).prop_pin = (free_starter)
                free_starter += 1
                If free_starter = 28 Then free_starter = 32
            End If

        Next

        result.AppendLine(reps.ToString & " pins changed")
        Return True
    End Function

    ''' <summary>
    ''' Rotates a toy's assigned pins among that toy's own records. px(1) names the toy, and an
    ''' optional integer px(2) gives the number of one-step rotations. With three records on Pa0,
    ''' Pa1 and Pa2, one step moves the second to Pa0, the third to Pa1 and the first to Pa2. A
    ''' negative count becomes list_length plus the count, so -1 over four records is 3 steps, and a
    ''' count still negative becomes 0.
    ''' </summary>
    Public Function shuffle_pins(ByVal px() As String) As Boolean
        Dim A As Integer
        Dim shift_by As Integer
        Dim i, j As Integer
        Dim index As Integer = -1
        Dim limit As Integer = -1


        ' Sorting by pin makes collect_related_pins gather the toy's records in pin order.
        sort_toys(sort_field.prop_pin)

        If px.Length > 1 Then
            index = is_toy(px(1))
        End If
        If index <> -1 Then
            shift_by = 0
            If px.Length = 3 Then
                If is_number(px(2)) Then
                    shift_by = CInt(px(2))

                End If
            End If
            ' This first collection only sets list_length for the negative-count conversion.
            collect_related_pins(index)
            If shift_by < 0 Then
                shift_by = (list_length + shift_by)
            End If
            If shift_by < 0 Then
                shift_by = 0
            End If

            For i = 1 To shift_by
                ' Collecting again at each step captures the pins the previous step wrote. The
                ' records stay at the same positions because nothing re-sorts them.
                collect_related_pins(index)
                ' Writing starts at the second record, so each signal takes the pin of the one
                ' before it and the first takes the last pin. A lone signal keeps its pin.
                A = Math.Min(2, list_length)
                For j = 1 To list_length
                    toy_pins(locations(A)).prop_pin = temp_list(j).prop_pin
                    A += 1
                    If A > list_length Then A = 1
                Next
            Next
        End If

        result.AppendLine(list_length.ToString & " items shuffled " & shift_by.ToString & " pin positions")
        Return True
    End Function

    ''' <summary>
    ''' Accepts digits and + or - signs in any position, then lets CInt reject anything that is not
    ''' a valid integer, such as 1-2 or an empty string. A lone + or - is therefore not a number,
    ''' which lets get_parameters treat them as switches.
    ''' </summary>
    Public Function is_number(ByVal x As String) As Boolean
        For i = 1 To Len(x)
            Select Case Mid(x, i, 1)
                Case "0" To "9"
                Case "-" : Continue For
                Case "+" : Continue For
                Case Else
                    Return False
            End Select
        Next

        Dim t As Integer

        Try
            t = CInt(x)
        Catch ex As Exception
            Return False

        End Try

        Return True

    End Function


    ''' <summary>
    ''' Collects toy t's assigned records, in current toy_pins order, into locations (their
    ''' positions) and temp_list (copies). toy_pin_data is a structure, so temp_list keeps the old
    ''' values while toy_pins is overwritten.
    ''' </summary>
    Public Sub collect_related_pins(ByVal t As Integer)
        list_length = 0
        For i = 1 To toy_pin_count
            If toy_pins(i).owner = t And toy_pins(i).prop_pin <> -1 Then
                list_length += 1
                locations(list_length) = i
                temp_list(list_length) = toy_pins(i)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Empties both tables and forgets the toy file name. Records reset to default values, so the
    ''' look-ahead counters in get_toys start from zero again.
    ''' </summary>
    Public Sub clear_all_toys()
        For i = 1 To toy_pin_count
            toy_pins(i) = Nothing
        Next

        toy_pin_count = 0

        For i = 1 To toy_count
            toys(i) = Nothing
        Next

        toy_count = 0
        toy_filename = ""

    End Sub

    ''' <summary>
    ''' Shifts assigned pin numbers upward as plain integers. No argument adds 1 to every assigned
    ''' pin, and a positive number n adds n to every assigned pin. A pin adds 1 to every record on
    ''' that pin or above, and a pin followed by a positive count n adds n to those records.
    ''' Example: insert pa4 2 moves Pa4 to Pa6 and Pa5 to Pa7 and leaves Pa0-Pa3 alone.
    ''' </summary>
    Public Function insert(ByVal px() As String) As Boolean
        Dim t_index As Integer = -1
        Dim v As Integer = -1

        sort_toys(sort_field.prop_pin)

        Select Case px.Length - 1
            Case 0
                For i = 1 To toy_pin_count
                    If toy_pins(i).prop_pin <> -1 Then
                        toy_pins(i).prop_pin += 1
                    End If
                Next
            Case 1
                t_index = get_pin_number(px(1))
                ' A bare number is tried as a count first; a pin token is not a number, so v stays
                ' -1 and the pin branch runs.
                If is_number(px(1)) Then v = CInt(px(1))
                If Math.Sign(v) = 1 Then
                    For i = 1 To toy_pin_count
                        If toy_pins(i).prop_pin <> -1 Then
                            toy_pins(i).prop_pin += v

                        End If
                    Next
                Else
                    If t_index <> -1 Then
                        For i = 1 To toy_pin_count
                            ' Unassigned records (-1) are never at or above a valid pin, so they
                            ' stay unassigned.
                            If toy_pins(i).prop_pin >= t_index Then
                                toy_pins(i).prop_pin += 1
                            End If
                        Next
                    Else
                        If t_index = -1 Then
                            result.AppendLine("Bad pin number")
                            Return False
                        End If

                        If Math.Sign(v) <> 1 Then
                            result.AppendLine("Bad repeat value")
                            Return False
                        End If


                    End If
                End If
            Case 2
                t_index = get_pin_number(px(1))
                If is_number(px(2)) Then v = CInt(px(2))
                ' With a bad pin or a count that is not positive nothing changes, and True is
                ' still returned.
                If t_index <> -1 And Math.Sign(v) = 1 Then
                    For i = 1 To toy_pin_count
                        If toy_pins(i).prop_pin >= t_index Then
                            toy_pins(i).prop_pin += v
                        End If
                    Next
                End If

        End Select

        Return True
    End Function

    ''' <summary>
    ''' Writes destpath\top_entity_name, with any .p1v removed and .spin added. The file holds a
    ''' p1_config header, a CON block with clock settings, the memory map in braces, one constant
    ''' per assigned pin in pin order, and an empty PUB main. Each constant line is the signal name
    ''' padded to 16, then = and the bit number padded to 24, then a comment with PIN_ and the FPGA
    ''' pin.
    ''' </summary>
    Public Function gen_spin_file() As Boolean
        Dim spin_file_num As Integer
        Dim spin_filename As String
        Dim t As String
        Dim cog_led_flag As Boolean
        Dim pa, pb As Boolean
        Dim l(2) As String
        Dim it As Integer

        spin_file_num = FreeFile()

        sort_toys(sort_field.prop_pin)

        spin_filename = destpath & "\" & top_entity_name
        If spin_filename.EndsWith(".p1v") Then
            spin_filename = spin_filename.Replace(".p1v", "")
        End If

        If Not spin_filename.EndsWith(".spin") Then
            spin_filename &= ".spin"
        End If

        Try
            FileOpen(spin_file_num, spin_filename, OpenMode.Output)
        Catch ex As Exception
            result.AppendLine(spin_filename)
            result.AppendLine(ex.Message)
            Return False
        End Try

        reset_last()

        Print(spin_file_num, p1_config("'' ") & vbCrLf)
        Print(spin_file_num, "CON" & vbCrLf)
        Print(spin_file_num, vbCrLf)
        Print(spin_file_num, vbTab & "_clkmode = xtal1 + pll16x" & vbCrLf)
        Print(spin_file_num, vbTab & "_clkfreq = " & clkfreq_str() & vbCrLf)
        Print(spin_file_num, vbCrLf)

        ' memory_map writes into result, so the buffer is cleared, copied into the file and
        ' cleared again; any messages gathered before this call are lost.
        result.Clear()
        memory_map()
        Print(spin_file_num, "{{" & vbCrLf)
        Print(spin_file_num, result.ToString)
        Print(spin_file_num, "}}" & vbCrLf)
        Print(spin_file_num, vbCrLf)


        result.Clear()


        For i = 1 To toy_pin_count

            ' Signal names are written without their .n suffix.
            t = toy_pins(i).pin_name
            t += StrDup(16 - Len(t), " ")
            If toy_pins(i).prop_pin <> -1 Then
                ' Headers are printed once, before the first Port A, Port B and Port X constant;
                ' Port C and D constants follow without a header of their own.
                If (toy_pins(i).prop_pin < 32) And Not (pa) Then

                    Print(spin_file_num, vbTab & "'PortA pin assignments" & vbCrLf)
                    pa = True
                End If

                If (toy_pins(i).prop_pin > 31) And (toy_pins(i).prop_pin < 64) And Not (pb) Then

                    Print(spin_file_num, vbCrLf & vbTab & "'PortB pin assignments" & vbCrLf)
                    pb = True
                End If


                If (toy_pins(i).prop_pin >= 1000) And Not (cog_led_flag) Then

                    Print(spin_file_num, vbCrLf & vbTab & "'Cog LEDs (n/a)" & vbCrLf)
                    cog_led_flag = True
                End If


                ' Constant values are bit numbers within the port: Pb5 (37) writes 5, Pc6 (70)
                ' writes 6 and Px2 (1002) writes 2.
                it = toy_pins(i).prop_pin
                If it >= 1000 Then it -= 1000
                If it > 31 Then it = it Mod 32
                t &= "= " & it.ToString
                t += StrDup(24 - Len(t), " ")


                t &= "'PIN_" & UCase(toy_pins(i).fpga_pin)
                Print(spin_file_num, vbTab & t & vbCrLf)


            End If

        Next

        Print(spin_file_num, vbCrLf)
        Print(spin_file_num, "PUB main" & vbCrLf)
        Print(spin_file_num, vbCrLf)

        FileClose(spin_file_num)
        result.AppendLine(spin_filename & " build OK")

        Return True

    End Function

    ''' <summary>
    ''' Writes destpath\project_name, with any .p1v removed and .qsf added. The file holds global
    ''' settings, one location assignment per assigned pin, fixed clock, reset and io[30]/io[31]
    ''' lines for the selected board target, then one current-strength assignment per assigned pin
    ''' and a pull-up on inp_resn. Each pin maps to io, iob, ioc, iod or ledc plus its bit, so
    ''' prop_pin 70 on FPGA pin A5 becomes set_location_assignment PIN_A5 -to ioc[6].
    ''' </summary>
    Public Function gen_qsf_file() As Boolean
        Dim qsf_file_num As Integer
        Dim qsf_filename As String
        Dim t As String

        qsf_file_num = FreeFile()

        qsf_filename = destpath & "\" & project_name
        If qsf_filename.EndsWith(".p1v") Then
            qsf_filename = qsf_filename.Replace(".p1v", "")
        End If
        If Not qsf_filename.EndsWith(".qsf") Then
            qsf_filename &= ".qsf"
        End If

        sort_toys(sort_field.prop_pin)

        Try
            FileOpen(qsf_file_num, qsf_filename, OpenMode.Output)
        Catch ex As Exception
            result.AppendLine(qsf_filename)
            result.AppendLine(ex.Message)
            Return False
        End Try

        reset_last()
        Print(qsf_file_num, p1_config("# ") & vbCrLf)

        t = "set_global_assignment -name FAMILY " & Chr(34) & target_family & Chr(34)
        Print(qsf_file_num, t & vbCrLf)

        t = "set_global_assignment -name DEVICE " & target_device
        Print(qsf_file_num, t & vbCrLf)

        t = "set_global_assignment -name VERILOG_INPUT_VERSION SYSTEMVERILOG_2005"
        Print(qsf_file_num, t & vbCrLf)

        t = "set_global_assignment -name STRATIX_DEVICE_IO_STANDARD " & Chr(34) & "3.3-V LVCMOS" & Chr(34)
        Print(qsf_file_num, t & vbCrLf)
        Print(qsf_file_num, vbCrLf)


        For i = 1 To toy_pin_count
            If toy_pins(i).prop_pin <> -1 Then
                t = "set_location_assignment PIN_" & toy_pins(i).fpga_pin

                t &= " -to "
                ' Port X pins go to ledc; every other pin starts as io and gains a b, c or d
                ' suffix from its range.
                If toy_pins(i).prop_pin >= 1000 Then
                    t &= "ledc"
                Else
                    t &= "io"
                End If
                If (toy_pins(i).prop_pin > 31) And (toy_pins(i).prop_pin < 64) Then t &= "b"
                If (toy_pins(i).prop_pin > 63) And (toy_pins(i).prop_pin < 96) Then t &= "c"
                If (toy_pins(i).prop_pin > 95) And (toy_pins(i).prop_pin < 128) Then t &= "d"


                t &= "["
                If toy_pins(i).prop_pin >= 1000 Then
                    t &= (toy_pins(i).prop_pin - 1000).ToString

                Else
                    If toy_pins(i).prop_pin < 32 Then
                        t &= toy_pins(i).prop_pin.ToString

                    Else
                        If (toy_pins(i).prop_pin > 31) And (toy_pins(i).prop_pin < 64) Then t &= (toy_pins(i).prop_pin - 32).ToString
                        If (toy_pins(i).prop_pin > 63) And (toy_pins(i).prop_pin < 96) Then t &= (toy_pins(i).prop_pin - 64).ToString
                        If (toy_pins(i).prop_pin > 95) And (toy_pins(i).prop_pin < 128) Then t &= (toy_pins(i).prop_pin - 96).ToString
                    End If
                End If

                t &= "]" & vbCrLf
                Print(qsf_file_num, t)
            End If
        Next


        Print(qsf_file_num, vbCrLf)

        ' io[30] and io[31] are among the Pa28-Pa31 that collect_pin_lists keeps out of the free
        ' list, so the add commands never give them to a toy.
        If target = board.nano Then
            t = "set_location_assignment PIN_R8 -to clock_50" & vbCrLf
            Print(qsf_file_num, t)
            t = "set_location_assignment PIN_D9 -to inp_resn" & vbCrLf
            Print(qsf_file_num, t)
            t = "set_location_assignment PIN_B11 -to io[30]" & vbCrLf
            Print(qsf_file_num, t)
            t = "set_location_assignment PIN_E10 -to io[31]" & vbCrLf
            Print(qsf_file_num, t)
        End If

        If target = board.de2_115 Then
            t = "set_location_assignment PIN_Y2 -to clock_50" & vbCrLf
            Print(qsf_file_num, t)
            t = "set_location_assignment PIN_AE24 -to inp_resn" & vbCrLf
            Print(qsf_file_num, t)
            t = "set_location_assignment PIN_AG23 -to io[30]" & vbCrLf
            Print(qsf_file_num, t)
            t = "set_location_assignment PIN_AF26 -to io[31]" & vbCrLf
            Print(qsf_file_num, t)

        End If

        If target = board.be_cv Then
            t = "set_location_assignment PIN_H13 -to clock_50" & vbCrLf
            Print(qsf_file_num, t)
            t = "set_location_assignment PIN_M16 -to inp_resn" & vbCrLf
            Print(qsf_file_num, t)
            t = "set_location_assignment PIN_T9 -to io[31]" & vbCrLf
            Print(qsf_file_num, t)
            t = "set_location_assignment PIN_T10 -to io[30]" & vbCrLf
            Print(qsf_file_num, t)

        End If

        If target = board.be_max10 Then
            t = "set_location_assignment PIN_N14 -to clock_50" & vbCrLf
            Print(qsf_file_num, t)
            t = "set_location_assignment PIN_C13 -to inp_resn" & vbCrLf
            Print(qsf_file_num, t)
            t = "set_location_assignment PIN_C17 -to io[30]" & vbCrLf
            Print(qsf_file_num, t)
            t = "set_location_assignment PIN_J13 -to io[31]" & vbCrLf
            Print(qsf_file_num, t)

        End If

        Print(qsf_file_num, vbCrLf)

        For i = 1 To toy_pin_count
            If toy_pins(i).prop_pin <> -1 Then
                t = "set_instance_assignment -name CURRENT_STRENGTH_NEW "
                t &= Chr(34) & "MAXIMUM CURRENT" & Chr(34) & " -to "
                If toy_pins(i).prop_pin >= 1000 Then
                    t &= "ledc[" & (toy_pins(i).prop_pin - 1000).ToString & "]" & vbCrLf
                Else
                    If toy_pins(i).prop_pin < 32 Then
                        t &= "io[" & toy_pins(i).prop_pin.ToString & "]" & vbCrLf

                    Else
                        If toy_pins(i).prop_pin > 31 And toy_pins(i).prop_pin < 64 Then
                            t &= "iob[" & (toy_pins(i).prop_pin - 32).ToString & "]" & vbCrLf
                        End If

                        If toy_pins(i).prop_pin > 63 And toy_pins(i).prop_pin < 96 Then
                            t &= "ioc[" & (toy_pins(i).prop_pin - 64).ToString & "]" & vbCrLf
                        End If

                        If toy_pins(i).prop_pin > 95 And toy_pins(i).prop_pin < 128 Then
                            t &= "iod[" & (toy_pins(i).prop_pin - 96).ToString & "]" & vbCrLf
                        End If

                    End If
                End If

                Print(qsf_file_num, t)
            End If

        Next

        t = "set_instance_assignment -name WEAK_PULL_UP_RESISTOR ON -to inp_resn" & vbCrLf
        Print(qsf_file_num, t)

        FileClose(qsf_file_num)

        result.AppendLine(qsf_filename & " build OK")

        Return True

    End Function

    ''' <summary>
    ''' Writes fn, with any .p1v removed and .pins added, as a list of commands. The first is a
    ''' loadtoys line naming toy_filename, followed by one add line per assigned record in load
    ''' order, giving its signal name and its port-relative pin. Example: a record on 1003 is
    ''' written with px3.
    ''' </summary>
    Public Function save_pins(ByVal fn As String) As Boolean

        Dim toy_file_num As Integer
        Dim t As String
        Dim l(2) As String
        Dim index As Integer

        toy_file_num = FreeFile()

        If fn.EndsWith(".p1v") Then
            fn = fn.Replace(".p1v", "")
        End If

        If Not fn.EndsWith(".pins") Then
            fn &= ".pins"
        End If

        Try
            FileOpen(toy_file_num, fn, OpenMode.Output)
        Catch ex As Exception
            result.AppendLine(fn)
            result.AppendLine(ex.Message)
            Return False
        End Try

        ' Load order keeps the saved lines in the same order as the .toys file.
        sort_toys(sort_field.loaded_order)

        Print(toy_file_num, "loadtoys " & toy_filename & vbCrLf)

        For i = 1 To toy_pin_count
            If toy_pins(i).prop_pin <> -1 Then
                ' The signal name keeps its duplicate suffix, so the add finds the same record.
                t = "add " & toy_pins(i).pin_name
                If toy_pins(i).pin_name_index <> 0 Then t &= "." & toy_pins(i).pin_name_index.ToString
                If toy_pins(i).prop_pin < 32 Then
                    t &= " pa" & toy_pins(i).prop_pin.ToString & vbCrLf
                Else
                    If (toy_pins(i).prop_pin > 31) And (toy_pins(i).prop_pin < 64) Then
                        index = toy_pins(i).prop_pin - 32
                        t &= " pb" & index.ToString & vbCrLf
                    Else
                        If (toy_pins(i).prop_pin > 63) And (toy_pins(i).prop_pin < 96) Then
                            index = toy_pins(i).prop_pin - 64
                            t &= " pc" & index.ToString & vbCrLf
                        Else
                            If (toy_pins(i).prop_pin > 95) And (toy_pins(i).prop_pin < 128) Then
                                index = toy_pins(i).prop_pin - 96
                                t &= " pd" & index.ToString & vbCrLf
                            Else
                                index = toy_pins(i).prop_pin - 1000
                                t &= " px" & index.ToString & vbCrLf
                            End If
                        End If
                    End If

                End If

                Print(toy_file_num, t)
            End If
        Next


        FileClose(toy_file_num)
        result.AppendLine(fn & " saved OK")

        l = split_filename(fn, "")
        pin_filename = l(1)

        Return True

    End Function

    ''' <summary>
    ''' Looks for fn, turned into a .pins name, inside destpath, and reports when it is missing.
    ''' Otherwise it clears all toys, passes the full path to load_project and records the bare name
    ''' in pin_filename. The clearing comes after the existence check, so a missing file leaves the
    ''' current table untouched.
    ''' </summary>
    Public Function load_pins(ByVal fn As String) As Boolean
        Dim pin_file_name As String
        Dim toy_file_num As Integer

        toy_file_num = FreeFile()

        If Trim(fn) = "" Then Return False
        If fn.EndsWith(".p1v") Then
            fn = fn.Replace(".p1v", "")
        End If

        If Not fn.EndsWith(".pins") Then
            fn &= ".pins"
        End If


        pin_file_name = fn


        fn = destpath & "\" & fn

        If Not FileIO.FileSystem.FileExists(fn) Then
            result.AppendLine(fn & " does not exist")
            Return False
        End If


        clear_all_toys()
        load_project(fn, ".pins")
        result.AppendLine(fn & " loaded OK")
        pin_filename = pin_file_name

        Return True
    End Function

    ''' <summary>
    ''' Reads the set_location_assignment lines of a .qsf file and assigns pins to the records whose
    ''' FPGA pin matches: -to io[n] gives pin n and -to ledc[n] gives 1000 + n. A line is skipped
    ''' when it names an FPGA pin that no record has, or when its target, such as iob[n], starts
    ''' with neither io[ nor ledc[.
    ''' </summary>
    Public Function load_default_pins(ByVal fn As String) As Boolean
        Dim qsf_file_num As Integer
        Dim ig As Integer
        Dim io As Integer
        Dim l() As String
        Dim qsf_file_line As String
        Dim d As Integer
        Dim s As String = "set_location_assignment "


        qsf_file_num = FreeFile()

        If Not fn.EndsWith(".qsf") Then
            fn &= ".qsf"
        End If

        Try
            FileOpen(qsf_file_num, fn, OpenMode.Input)
        Catch ex As Exception
            result.AppendLine(fn)
            result.AppendLine(ex.Message)
            Return False
        End Try

        Do Until EOF(qsf_file_num)
            qsf_file_line = LineInput(qsf_file_num)

            If qsf_file_line.StartsWith(s) Then
                qsf_file_line = qsf_file_line.Replace(s, "")
                ' Once the prefix is removed, token 0 is PIN_xx, token 1 is -to and token 2 is the
                ' target.
                l = qsf_file_line.Split(New String() {" "}, StringSplitOptions.RemoveEmptyEntries)

                d = is_valid_fpga(l(0))

                If d <> -1 Then

                    If l(2).StartsWith("io[") Then
                        l(2) = l(2).Replace("io[", "")
                        l(2) = l(2).Replace("]", "")
                        toy_pins(d).prop_pin = CInt(l(2))
                        io += 1
                    End If

                    If l(2).StartsWith("ledc[") Then
                        l(2) = l(2).Replace("ledc[", "")
                        l(2) = l(2).Replace("]", "")
                        toy_pins(d).prop_pin = (1000 + CInt(l(2)))
                        ig += 1

                    End If
                End If

            End If



        Loop

        FileClose(qsf_file_num)

        result.AppendLine(io.ToString & " I/O pins connected.")
        result.AppendLine(ig.ToString & " cog leds connected.")

        Return True


    End Function

    ''' <summary>
    ''' Accepts a token PIN_xx in any case and returns the position in toy_pins of the record with
    ''' FPGA pin xx, or -1. A token without the PIN_ prefix never matches, so a bare pin name is not
    ''' mistaken for an FPGA pin.
    ''' </summary>
    Public Function is_valid_fpga(ByVal x As String) As Integer
        Dim i As Integer

        x = UCase(x)
        If x.StartsWith("PIN_") = False Then
            Return -1
        End If

        x = x.Replace("PIN_", "")

        For i = 1 To toy_pin_count
            If toy_pins(i).fpga_pin = x Then
                Return i
            End If
        Next


        Return -1
    End Function

    ''' <summary>
    ''' With no argument, resets last_div and last_mul to -1. Otherwise it takes a target in MHz and
    ''' lists every multiplier from 1 to 24 and divider from 1 to 12 whose output (50,000,000 times
    ''' mul over div, halved and truncated) lies strictly within 10% of the target, sorted by
    ''' frequency. Example: 80 gives a window of 72 to 88 MHz, which includes mul 16 div 5 at
    ''' exactly 80,000,000.
    ''' </summary>
    Public Function change_clock(ByVal px() As String) As Boolean
        Dim count As Integer
        Dim target_freq As Double
        Dim low_window As Double
        Dim high_window As Double
        Dim freq As Double
        Dim i As Integer
        Dim j As Integer
        ' There are at most 24 x 12 = 288 candidates, which fit in the 500 slots.
        Dim pll(500) As pll_data
        Dim flag As Boolean
        Dim temp As pll_data
        Dim tt As String

        If px.Length = 1 Then
            last_div = -1
            last_mul = -1
            Return True
        End If

        target_freq = CType(px(1), Double) * 1000000
        low_window = target_freq * 0.9
        high_window = target_freq * 1.1

        For i = 1 To 24
            For j = 1 To 12

                freq = (50000000 * (i)) / (j)
                freq = freq / 2
                freq = Int(freq)

                If freq > low_window And freq < high_window Then
                    count += 1
                    pll(count).freq = freq
                    pll(count).mul = i
                    pll(count).div = j
                End If


            Next
        Next


        Do
            flag = False
            For i = 1 To count - 1
                If pll(i).freq > pll(i + 1).freq Then
                    flag = True
                    temp = pll(i)
                    pll(i) = pll(i + 1)
                    pll(i + 1) = temp
                End If
            Next
        Loop Until flag = False

        result.AppendLine("PLL settings for clock speeds within 10% of " & px(1) & "Mhz : ")
        For i = 1 To count
            tt = " * " & pll(i).mul.ToString
            If pll(i).mul < 10 Then tt &= " "
            result.Append(tt)

            tt = " / " & pll(i).div.ToString
            If pll(i).div < 10 Then tt &= " "
            result.Append(tt)

            tt = " = " & pll(i).freq.ToString
            result.AppendLine(tt)
        Next

        Return True

    End Function

    ''' <summary>
    ''' Writes seven 16-byte rows into rom_image from &amp;HFF00 to &amp;HFF6F, one byte per
    ''' character. The rows are a row of = at &amp;HFF00, two text rows, a row of - at &amp;HFF30,
    ''' another text row, a row of = at &amp;HFF50 and sixteen zero bytes at &amp;HFF60.
    ''' </summary>
    Public Sub restore_logo()
        Dim s As String
        Dim i As Integer

        s = StrDup(16, "=")
        For i = 0 To 15
            rom_image(&HFF00 + i) = Asc(Mid(s, i + 1, 1))
        Next

        s = " Copyright 2015 "
        For i = 0 To 15
            rom_image(&HFF10 + i) = Asc(Mid(s, i + 1, 1))
        Next

        s = " Parallax, Inc. "
        For i = 0 To 15
            rom_image(&HFF20 + i) = Asc(Mid(s, i + 1, 1))
        Next

        s = StrDup(16, "-")
        For i = 0 To 15
            rom_image(&HFF30 + i) = Asc(Mid(s, i + 1, 1))
        Next

        s = "www.parallax.com"
        For i = 0 To 15
            rom_image(&HFF40 + i) = Asc(Mid(s, i + 1, 1))
        Next

        s = StrDup(16, "=")
        For i = 0 To 15
            rom_image(&HFF50 + i) = Asc(Mid(s, i + 1, 1))
        Next

        For i = 0 To 15
            rom_image(&HFF60 + i) = 0
        Next



    End Sub

    ''' <summary>
    ''' Classifies every token after px(0), stores the matches in the shared *_list arrays and
    ''' returns how many tokens matched something. Each token is tried as a toy, a signal, an FPGA
    ''' pin, a port pin and a plain number, and it may match several, so a toy and a signal with the
    ''' same name fill both lists. * sets all_remaining, + and - set myswitch to 1 and 0, and
    ''' anything unmatched is kept in u_list. Example: add LEDS pa0 4 gives t_count 1, p_count 1 and
    ''' n_count 1 with n_list(1) = 4.
    ''' </summary>
    Public Function get_parameters(ByVal px() As String) As Integer
        Dim count As Integer
        Dim found_a_ref As Boolean


        ' All counts are reset on every call, so the lists describe only the latest command.
        p_count = 0
        t_count = 0
        f_count = 0
        s_count = 0
        u_count = 0
        n_count = 0
        all_remaining = 0
        myswitch = -1

        ' An empty array returns 0 before the loop, and px(0) is never classified.
        If px.Length = 0 Then Return 0

        For i = 1 To px.Length - 1

            found_a_ref = False

            q = is_toy(px(i))
            If q <> -1 Then
                t_count += 1
                t_list(t_count) = q
                found_a_ref = True
            End If


            q = is_signal(px(i))
            If q <> -1 Then
                s_count += 1
                s_list(s_count) = q
                found_a_ref = True
            End If

            q = is_valid_fpga(px(i))
            If q <> -1 Then
                f_count += 1
                f_list(f_count) = q
                found_a_ref = True
            End If


            q = get_pin_number(px(i))
            If q <> -1 Then
                p_count += 1
                p_list(p_count) = q
                found_a_ref = True
            End If

            If is_number(px(i)) Then
                n_count += 1
                n_list(n_count) = get_bit_number(px(i))
                found_a_ref = True
            End If

            If px(i) = "*" Then
                all_remaining = 1
                found_a_ref = True
            End If

            If px(i) = "+" Then
                myswitch = 1
                found_a_ref = True
            End If


            If px(i) = "-" Then
                myswitch = 0
                found_a_ref = True
            End If


            If found_a_ref Then
                count += 1
            Else
                u_count += 1
                u_list(u_count) = px(i)
            End If


        Next

        If local_debug Then

            Console.ForegroundColor = ConsoleColor.Cyan
            result.AppendLine("Items = " & count.ToString)

            If t_count <> 0 Then
                result.AppendLine("Toy refs = " & t_count.ToString)
                For i = 1 To t_count
                    result.AppendLine("    " & toys(t_list(i)).ToString)
                Next
            End If


            If p_count <> 0 Then
                result.AppendLine("Pin refs = " & p_count.ToString)
                For i = 1 To p_count
                    result.AppendLine("    " & port_pin(p_list(i)))
                Next
            End If

            If f_count <> 0 Then
                result.AppendLine("FPGA refs = " & f_count.ToString)
                For i = 1 To f_count
                    result.AppendLine("    " & toy_pins(f_list(i)).ToString)
                Next
            End If

            If s_count <> 0 Then
                result.AppendLine("Signal refs = " & s_count.ToString)
                For i = 1 To s_count
                    result.AppendLine("    " & toy_pins(s_list(i)).ToString)
                Next

            End If

            If n_count <> 0 Then
                result.AppendLine("Num count = " & n_count.ToString)
                For i = 1 To n_count
                    result.AppendLine("    " & n_list(i).ToString)
                Next
            End If

            If u_count <> 0 Then
                result.AppendLine("Unknown = " & u_count.ToString)
                For i = 1 To u_count
                    result.AppendLine("    " & u_list(i) & "?")
                Next
            End If


        End If

        Return count

    End Function


    ''' <summary>
    ''' Draws the hub memory layout into result as a column of boxes. From the bottom address up
    ''' these are hub RAM from 0, the character ROM, any unused gap, the high ROM with its file name
    ''' and, above 64k, the extra RAM from &amp;H10000. Above 64k the low RAM box is 64k less 4k,
    ''' less another 16k with the character ROM and another 12k with the 16k high ROM. Example:
    ''' hub_ram 128 with char_rom set and a 4k high ROM gives 44k Hub RAM at 0-&amp;HAFFF and +64k
    ''' Extra Hub RAM at &amp;H10000-&amp;H1FFFF.
    ''' </summary>
    Public Function memory_map() As Boolean
        Dim l() As String
        Dim start As Integer
        Dim lim As Integer
        Dim pp As Integer

        start = hub_ram
        If start > 64 Then
            pp = Math.Abs(64 - hub_ram)
            start = hub_ram - pp

            start -= 4

            If char_rom <> 0 Then
                start -= 16
            End If
            If high_rom_size = 16 Then
                start -= 12
            End If

        End If

        lim = (start * (1024)) - 1
        box(start.ToString & "k Hub RAM", 0, lim)

        If char_rom <> 0 Then
            box("16k Character ROM", &H8000, &HBFFF)
        End If

        If char_rom = 0 And hub_ram = 32 And high_rom_size = 16 Then
            box("!! 16k Not used !!", &H8000, &HBFFF)

        ElseIf char_rom = 0 And hub_ram = 32 And high_rom_size = 4 Then
            box("!! 28k Not used !!", &H8000, &HEFFF)

        ElseIf char_rom = 0 And hub_ram = 48 And high_rom_size = 4 Then
            box("!! 12k Not used !!", &HC000, &HEFFF)

        ElseIf char_rom And (high_rom_size = 4) Then
            box("!! 12k not used !!", &HC000, &HEFFF)

        ElseIf high_rom_size = 4 And hub_ram = 56 Then
            box("!! 4k Not used !!", &HE000, &HEFFF)
        End If


        l = split_filename(high_rom_filename, "")

        If high_rom_size = 4 Then
            box("4k Spin/Booter ROM", &HF000, &HFFFF, l(1))

        Else
            box("16k Trig/Spin/Booter ROM", &HC000, &HFFFF, l(1))

        End If

        ' The end address is computed for every size but drawn only above 64k.
        start = &H10000 + ((hub_ram - 64) * 1024) - 1
        If hub_ram > 64 Then box("+" & (hub_ram - 64).ToString & "k Extra Hub RAM", &H10000, start)
        ' The empty label draws only a border line, which closes the last box.
        box("", 0, 0)
        Return True
    End Function

    ''' <summary>
    ''' Appends one box section: a top border, then, unless x is empty, the start address line, the
    ''' centred label, an optional second label and the end address line. Each box draws only its
    ''' top border, so boxes stack sharing one line, and a final call with an empty label closes the
    ''' column.
    ''' </summary>
    Public Sub box(ByVal x As String, ByVal sa As Integer, ByVal fa As Integer, Optional ByVal m2 As String = "")
        Dim s As String
        Dim ll As Integer
        Dim t As String

        ll = 30

        s = StrDup(8, " ") & "+" & StrDup(ll, "-") & "+"
        result.AppendLine(s)


        If x = "" Then Exit Sub


        t = hex_address(sa, 5) & "|" & StrDup(ll, " ") & "|"
        result.AppendLine(t)


        t = StrDup(8, " ") & "|" & centre(x, ll) & "|"
        result.AppendLine(t)

        If m2 <> "" Then


            t = StrDup(8, " ") & "|" & centre(m2, ll) & "|"
            result.AppendLine(t)


        End If

        t = hex_address(fa, 5) & "|" & StrDup(ll, " ") & "|"
        result.AppendLine(t)


    End Sub

    ''' <summary>
    ''' Pads x to width l with the spare space split around it. The left share is off/2 converted by
    ''' CType, which rounds halves to even. Example: 3 characters in 30 columns leave 27; 13.5
    ''' rounds to 14 spaces on the left, and 13 go on the right.
    ''' </summary>
    Public Function centre(ByVal x As String, ByVal l As Integer) As String

        Dim off As Integer
        Dim s1 As String

        off = l - Len(x)
        off = CType(off / 2, Integer)
        s1 = StrDup(off, " ") & x

        off = l - Len(s1)
        s1 = s1 & StrDup(off, " ")
        Return s1
    End Function

    ''' <summary>
    ''' Reports free pins and per-port usage from a fresh collect_pin_lists, showing the Port B, C
    ''' and D lines only for enabled ports, and then the first free pin. With nothing free,
    ''' free_pin_list(1) is -1 and shows as " - ".
    ''' </summary>
    Public Function get_stats() As Boolean
        Dim p1 As Integer
        Dim p2 As Integer
        Dim p3 As Integer
        Dim i As Integer

        If asym_cogs = 0 Then
            p1 = portb
            p2 = portc
            p3 = portd
        Else
            For i = 0 To cogs - 1
                p1 = p1 + asym_portb(i)
                p2 = p2 + asym_portc(i)
                p3 = p3 + asym_portd(i)
            Next
        End If

        collect_pin_lists()

        result.AppendLine("Total Free pins = " & free_pin_count.ToString)
        result.AppendLine("  PortA usage = " & porta_usage.ToString)

        If p1 <> 0 Then result.AppendLine("  PortB usage = " & portb_usage.ToString)
        If p2 <> 0 Then result.AppendLine("  PortC usage = " & portc_usage.ToString)
        If p3 <> 0 Then result.AppendLine("  PortD usage = " & portd_usage.ToString)

        result.AppendLine("First available pin = " & port_pin(free_pin_list(1)).ToString)


        Return True
    End Function

    ''' <summary>
    ''' Appends a summary of the configuration. With symmetric cogs it gives the cog count,
    ''' counters, video, clock in MHz, hub RAM and the enabled ports. With asym_cogs set it gives a
    ''' header line, then one line per cog built from the asym_* arrays.
    ''' </summary>
    Public Sub basic_info()
        Dim basic_str As String
        Dim i As Integer

        If asym_cogs = 0 Then


            basic_str = cogs.ToString & " x Cogs each with "
            basic_str &= counters.ToString & " x counters "
            If video <> 0 Then

                basic_str &= " + video "

            End If

            basic_str &= ", @ " & (clkfreq / 1000000).ToString & " MHz "
            basic_str &= " & " & hub_ram.ToString & "k Hub RAM "
            If portb <> 0 Then
                basic_str &= vbCrLf & ": PortB "

            End If

            If portc <> 0 Then
                basic_str &= ": PortC"

            End If

            If portd <> 0 Then
                basic_str &= ": PortD"

            End If

            result.AppendLine(basic_str)
        Else
            basic_str = cogs.ToString
            basic_str &= " cogs @ " & (clkfreq / 1000000).ToString & " MHz & "
            basic_str &= hub_ram.ToString & "k Hub RAM "
            result.AppendLine(basic_str)

            For i = 0 To cogs - 1
                basic_str = "  Cog #" & i.ToString & " has "
                basic_str &= asym_counters(i).ToString & " x counters "


                If asym_video(i) <> 0 Then
                    basic_str &= " + video "

                End If

                If asym_portb(i) <> 0 Then
                    basic_str &= ": PortB "

                End If

                If asym_portc(i) <> 0 Then
                    basic_str &= ": PortC "

                End If

                If asym_portd(i) <> 0 Then
                    basic_str &= ": PortD "

                End If


                result.AppendLine(basic_str)
            Next


        End If
    End Sub

End Module
