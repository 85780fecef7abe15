' Interactive console tool that sets up an FPGA build. It holds a set of module-level settings and
' a 64K byte ROM image, changed by commands typed at the prompt, passed on the command line or
' replayed from a saved .p1v project, and it turns templates in the source folder into Verilog and
' .tdf files. Every command goes through process_command, which edits the shared settings and then
' prints only the settings that differ from their last_ shadow copies. A build reads each template
' into temp and walks it in ascending order with copy_line, modify_line and comment_line, which
' write to file number 1 (the output) and file number 2 (the change log), so both must be open
' while they run. ROM data comes in through load_hex and load_binary_file and goes out through
' gen_hex, as word-addressed HEX records with the bytes of each 32-bit word reversed.
Imports System.IO

Module Module1
    ''' <summary>
    ''' Holds "-- " while the .tdf top file is built and "// " for the Verilog files; build_hub_mem
    ''' and build_hub keep whatever the step before them set.
    ''' </summary>
    Dim code_comment As String ' commnet character for current file type
    ''' <summary>
    ''' modify_line adds this text to each line it marks, and both modify_line and comment_line
    ''' write it to the change log, so it is set before those calls.
    ''' </summary>
    Dim reason As String
    ''' <summary>
    ''' Switch-type settings hold 1 for on and 0 for off, or 99 after a switch word that [switch]
    ''' does not recognise.
    ''' </summary>
    Dim cogs, counters, video, portb, char_rom, pll_multiplier As Integer
    ''' <summary>
    ''' rom_address is only ever set from calc_rom_address, so it always follows high_rom_size.
    ''' </summary>
    Dim pll_divider, hub_ram, invert_cog_leds, version, rom_address As Integer
    ''' <summary>
    ''' target is the board number set by load_defaults, 0 when no board matched, and it is written
    ''' first into saved projects.
    ''' </summary>
    Dim target, high_rom_size As Integer
    ''' <summary>
    ''' Counts the template lines held in temp, which start at index 1; each build step sets it back
    ''' to 0 before reading.
    ''' </summary>
    Dim lx As Integer ' lines rread from .tdf file

    ''' <summary>
    ''' Shadow copies of the settings as last shown. p1_config prints a setting only when it differs
    ''' from its shadow, so commands set a shadow to -1 or "?" to force that one setting into the
    ''' next summary.
    ''' </summary>
    Dim last_project_name As String
    Dim last_target_name As String
    Dim last_target_device As String
    Dim last_program_mode As String
    Dim last_cogs As Integer
    Dim last_counters As Integer
    Dim last_video As Integer
    Dim last_hub_ram As Integer
    Dim last_portb As Integer
    Dim last_version As Integer
    Dim last_high_rom_filename As String
    Dim last_mul As Integer
    Dim last_div As Integer
    Dim last_rom_size As Integer
    Dim last_char_rom As Integer
    Dim last_leds As Integer
    Dim last_top As String
    Dim last_config_device As String
    Dim last_dest As String
    Dim last_src As String

    ''' <summary>
    ''' Also the folder for saved projects, the build templates and the numbered template listings
    ''' written during a build.
    ''' </summary>
    Dim sourcepath As String = "c:\p1_fpga" ' default location of source files
    Dim destpath As String = "c:\p1_fpga\test"
    ''' <summary>
    ''' Added after the comment prefix to every generated line that modify_line or comment_line
    ''' changed, so edits can be found in the output files.
    ''' </summary>
    Dim marker As String = "<=- " ' marks modified lines
    Dim emsg As String = "*** ERROR *** "
    ''' <summary>
    ''' Indexed by absolute address $0000-$FFFF; dump, load_hex and load_binary_file stop at $FFFF.
    ''' </summary>
    Dim rom_image(66000) As Byte ' rom image
    ''' <summary>
    ''' When set, build_verilog_code asks to save the image as a new .hex before it builds, and it
    ''' does not copy the stock unscrambled.hex.
    ''' </summary>
    Dim custom_rom As Boolean = False ' true if custom rom has been loaded
    Dim project_name As String = "noname"
    Dim high_rom_filename As String = "unscrambled.hex" ' default high rom file
    Dim target_name As String = "Unknown"
    Dim target_device As String = "Unknown"
    Dim program_mode As String = "Unknown"
    Dim configuration_device As String = "Unknown"
    Dim low_rom_filename As String = "\hub_rom_low.hex"
    Dim top_entity_name As String = "top"
    ''' <summary>
    ''' Template lines go in from index 1 up to lx, so a template longer than 1000 lines does not
    ''' fit.
    ''' </summary>
    Dim temp(1000) As String ' temp store for verilog file being processed

    ''' <summary>
    ''' Prepares the source folder, checks that the templates exist, loads the defaults and runs the
    ''' command-line arguments, then prompts without end; the program stops only through End in
    ''' "bye", program_abort or a failed file check.
    ''' </summary>
    Sub Main()

        If Not My.Computer.FileSystem.DirectoryExists(sourcepath) Then ' check for default path
            Try
                My.Computer.FileSystem.CreateDirectory(sourcepath) ' if not there create it
            Catch ex As Exception
                Console.WriteLine(ex.Message)
                program_abort()
            End Try
        Else
            My.Computer.FileSystem.CurrentDirectory = (sourcepath) ' if there then make current directory
        End If

        ' filecheck looks up these names relative to the current directory, but the build steps
        ' later open them from sourcepath.
        Dim files() As String = {"top.tdf", "dig.v", "cog.v", "cog_ctr.v", "cog_alu.v", "cog_ram.v", "cog_vid.v", "hub_mem.v", "unscrambled.hex", "hub_rom_low.hex", "tim.tdf", "tim.inc", "hub.v"}
        If Not filecheck(files) Then ' exit to O/S if mandatory files are missing
            Console.ReadLine()
            End
        End If

        ' The 0 reaches targ as the string "0", which matches no board, so only the generic
        ' defaults apply: 8 cogs, 2 counters, 32K hub and 16K high ROM.
        load_defaults(0) ' load default configuration parameters
        Console.Clear()
        show_title() ' show title and issue command prompt
        ' With every shadow equal to its setting, the first summary after a command lists only
        ' what that command changed.
        update_last()

        ' Each argument is run as one whole command line, so a project name given as an argument
        ' loads that project before the prompt appears.
        For Each a In My.Application.CommandLineArgs
            process_command(a)
        Next

        While True ' loop till program termination in subroutine process_command
            Console.Write(">")
            Dim cmd As String = LCase(Console.ReadLine())
            process_command(cmd)
        End While
    End Sub

    ''' <summary>
    ''' Splits the lower-cased line on single spaces, so a(0) is the command and the later elements
    ''' are its parameters. Each case edits the shared settings and marks the shadows it touched, so
    ''' the summary at the end reports the change. A wrong parameter count usually leaves the
    ''' setting as it was.
    ''' </summary>
    Private Sub process_command(ByVal cmd As String)
        cmd = Trim(LCase(cmd))
        Dim a() As String = cmd.Split(" ")
        Dim f As Boolean = True ' command found flag
        Select Case a(0)

            Case "bye"
                End

            Case "?"
                show_command_list()

            Case "files"
                Console.WriteLine("Projects : " & sourcepath)
                available_files("*.p1v")

            Case "text"
                build_text(a)

            Case "top"
                If a.Length = 2 Then
                    top_entity_name = a(1)
                    ' "?" never equals a real name, so the top entity name shows in the next
                    ' summary.
                    last_top = "?"
                End If

            Case "name"  ' name of new project
                If a.Length = 2 Then
                    project_name = a(1)
                    last_project_name = "-"
                End If

            Case "new" ' start a new project
                ' Passing 0 gives the generic defaults, and an optional name replaces the project
                ' name; any words after the name are ignored.
                load_defaults(0)
                Select Case a.Length - 1
                    Case 0
                        project_name = "noname"
                    Case 1
                        project_name = a(1)
                End Select
                ' Reloading the stock ROM also clears custom_rom, so a new project starts from the
                ' unmodified high ROM image.
                load_default_rom()

            Case "cls" ' clears the screen
                Console.Clear()

            Case "char" ' char rom enable/disable
                If a.Length = 2 Then
                    char_rom = [switch](a(1))
                    ' Turning the character ROM on puts hub RAM back to 32K. This matches
                    ' config_check, which turns the character ROM off for any hub above 32K.
                    If char_rom Then hub_ram = 32
                    last_char_rom = -1
                End If


            Case "romsize"
                If a.Length = 2 Then
                    high_rom_size = Val(a(1))
                    ' For example "romsize 4" gives 65536 - 4096 = 61440, shown as $F000.
                    rom_address = calc_rom_address()
                    last_rom_size = -1
                    custom_rom = True
                End If


            Case "rom"
                Select Case a.Length - 1
                    Case 0
                        ' With no file name this only forces the current ROM file name into the
                        ' next summary.
                        last_high_rom_filename = "?"
                    Case 1
                        high_rom_filename = a(1)
                        If Not high_rom_filename.EndsWith(".hex") Then high_rom_filename &= ".hex"
                        custom_rom = True
                End Select

            Case "save" ' save current configuration 
                Select Case a.Length - 1
                    Case 0
                        save_project(project_name)
                    Case 1
                        save_project(a(1))
                End Select

            Case "target"
                If a.Length = 2 Then
                    ' A board word that is not recognised still resets every setting to the
                    ' generic defaults, because load_defaults resets before it matches the board.
                    load_defaults(a(1))
                End If

            Case "makerom" ' convert binary file to high rom .hex
                If a.Length = 3 Then
                    ' A size of 4 writes $F000-$FFFF; any other number writes $C000-$FFFF.
                    gen_rom(a(1), Val(a(2)))
                Else
                    Console.WriteLine("Expecting FILENAME ROMSIZE")
                End If

            Case "loadbin" ' load pasm/spin binary file to rom image
                If a.Length = 3 Then
                    Dim dest As Integer = get_dest(a(2))
                    load_binary_file(a(1), dest)
                Else
                    Console.WriteLine("Expecting 2 parameters FILENAME DESTINATION")
                End If

            Case "loadhex" ' load .hex file to rom image - default $C000
                ' Counting from a.Length - 2 makes case 0 mean that only a file name was given.
                ' With no file name the value is -1, so nothing loads and only the summary prints.
                Select Case a.Length - 2
                    Case 0
                        load_hex(a(1), &HC000)
                    Case 1
                        ' The address is plain hex with no prefix, for example "loadhex myrom
                        ' f000".
                        load_hex(a(1), Val("&h" & a(2) & "&"))
                End Select

            Case "cogs"
                If a.Length > 1 Then
                    cogs = Val(a(1))
                    last_cogs = -1
                End If
                ' config_check runs even when no value was given, so the limits are applied again
                ' to the current settings.
                config_check()

            Case "ctr"
                If a.Length > 1 Then
                    counters = Val(a(1))
                    last_counters = -1
                End If
                config_check()

            Case "hub"
                If a.Length > 1 Then
                    hub_ram = Val(a(1))
                    last_hub_ram = -1
                End If

                config_check()

            Case "mul" ' set pll multiply value
                If a.Length = 2 Then
                    pll_multiplier = Val(a(1))
                    last_mul = -1
                End If

            Case "div" ' set pll divider value
                If a.Length = 2 Then
                    pll_divider = Val(a(1))
                    last_div = -1
                End If

            Case "leds"
                If a.Length = 2 Then
                    invert_cog_leds = [switch](a(1))
                    last_leds = -1
                End If

            Case "portb"
                If a.Length = 2 Then
                    portb = [switch](a(1))
                    last_portb = -1
                End If

            Case "video"
                If a.Length = 2 Then
                    video = [switch](a(1))
                    last_video = -1
                    ' Turning video off also turns the character ROM off and marks it for the
                    ' summary.
                    If (video = 0) And char_rom Then
                        char_rom = 0
                        last_char_rom = -1
                    End If
                End If

            Case "build" ' build verilog files
                build_verilog_code()

            Case "dump" ' dump 256 bytes of high rom
                Select Case a.Length - 1
                    Case 0 ' default is high rom
                        ' With no address the whole 16K high ROM region is shown.
                        dump(&HC000, &HFFFF)
                    Case 1 ' display selected 256 bytes of rom
                        Dim dest As Integer = get_dest(a(1))
                        ' The address is rounded down to 16 and 256 bytes are shown, so "dump
                        ' c123" shows $C120-$C21F.
                        dest = dest And &HFFF0
                        dump(dest, (dest + 255))
                    Case 2 ' display bytes between the specified addresses
                        Dim start_addr As Integer = get_dest(a(1))
                        ' Only the start address goes through get_dest, so names such as "spin"
                        ' are accepted for the start but not for the finish.
                        Dim finish_addr As Integer = Val("&h" & a(2) & "&")
                        dump(start_addr, finish_addr)
                End Select

            Case "=" ' reset last_x variables to force display of all current configuration settings
                reset_last()

            Case "zspin" ' zero fill spin interpreter image
                ' The clear starts at $F004, the address get_dest gives for "spin", so the four
                ' bytes from $F000 keep their values.
                For x = &HF004 To &HF7FF
                    rom_image(x) = 0
                Next
                dump(&HF000, &HF7FF)


            Case "zboot" ' zero fill booter image
                For x = &HF800 To &HFEFF
                    rom_image(x) = 0
                Next
                dump(&HF800, &HFE7F)

            Case "zall" ' zero fill high rom image
                ' Clears the whole 16K region even when the ROM size is 4K.
                For x = &HC000 To &HFFFF
                    rom_image(x) = 0
                Next
                dump(&HC000, &HFFFF)


            Case "spin" ' dump spin interpreter area
                dump(&HF000, &HF7FF)

            Case "runner"
                dump(&HFF80, &HFFFF)

            Case "boot" ' dump boot area
                dump(&HF800, &HFE7F)

            Case "ver" ' set version number
                If a.Length = 2 Then
                    version = Val(a(1))
                    ' The version also lives in the last ROM byte, $FFFF. Changing it there marks
                    ' the ROM as custom, so the next build offers to save it.
                    If version <> rom_image(65535) Then
                        rom_image(65535) = version
                        custom_rom = True
                    End If
                    last_version = -1
                End If

            Case "dest" ' set destintion path
                If a.Length = 2 Then destpath = a(1)
                ' Set even without a parameter, so the bare command shows the destination path
                ' again.
                last_dest = "?"

            Case "src" ' set source path
                If a.Length = 2 Then sourcepath = a(1)
                last_src = "?"

            Case "path" ' display source and dest paths
                Console.WriteLine("Source path : " & sourcepath)
                Console.WriteLine("Destinarion path : " & destpath)

            Case Else ' check if project file name was entered or unknown command
                ' Any unrecognised word is tried as a project name with .p1v added, checked in the
                ' source folder, where load_project opens it.
                a(0) &= ".p1v"
                If Not My.Computer.FileSystem.FileExists(sourcepath & "\" & a(0)) Then
                    Console.WriteLine("??? Unknown command  ???")
                    f = False ' flag unknown command
                Else
                    load_project(a(0)) ' found project file - load the configuration
                End If
        End Select

        ' Unknown commands skip the summary. Every other command prints the settings that changed,
        ' each line starting with two spaces.
        If f Then
            Console.Write(p1_config("  ")) ' summarize the configuration setting
        End If

    End Sub

    ''' <summary>
    ''' Takes a hex start address and rejoins the remaining words with single spaces, then stores
    ''' each character code in the ROM image. Because x counts from 1, the address is lowered by 1
    ''' first: "text c010 hi" puts 'h' at $C010 and 'i' at $C011. The image is marked custom so a
    ''' build offers to save it.
    ''' </summary>
    Private Sub build_text(ByVal s As Array)
        ' write the text characters into the rom image from the start address
        Dim a As Integer = Val("&h" + s(1) + "&") - 1
        If s.Length > 3 Then
            For x = 3 To (s.Length - 1)
                s(2) = s(2) & " " + s(x)
            Next
        End If
        For x = 1 To (s(2).Length)
            rom_image(a + x) = Asc(Mid(s(2), x, 1))
        Next
        ' dump rounds a down to 16, so "text c010 ..." shows $C000 to $C08F.
        dump(a, (a + (8 * 16)))
        custom_rom = True
    End Sub

    Private Function get_dest(ByVal s As String) As Integer
        'utility function. Resolves cmd paramaters that may be symbolic or numeric. e.g. Spin, $c79e etc
        If s = "spin" Then
            Return &HF004
        ElseIf s = "boot" Then
            Return &HF800
        ElseIf s = "runner" Then
            Return &HFF80
        Else
            ' Val reads text that is not hex as 0; the & suffix keeps $8000-$FFFF positive.
            Return Val("&h" & s & "&")
        End If
    End Function

    ''' <summary>
    ''' The 99 result is stored by the callers as it is. sw_stat shows it as "???", while If tests
    ''' treat any nonzero value as on.
    ''' </summary>
    Private Function [switch](ByVal x As String) As Integer
        ' utility function Turns numbers/strings into ON(1) or OFF(0)
        Select Case x
            Case "on", "+", "enabled", "1", "true"
                Return (1)
            Case "off", "disabled", "-", "0", "false"
                Return (0)
            Case Else
                Console.WriteLine("Unknown switch value")
                Return (99)
        End Select
    End Function

    Private Function sw_stat(ByVal i As Integer) As String
        ' return switch status string (enabled/disabled)
        If i = 0 Then
            Return "disabled"
        ElseIf i = 1 Then
            Return "enabled"
        Else
            Return "???"
        End If
    End Function

    ''' <summary>
    ''' Writes the version into $FFFF first so the saved file carries it, then writes the image into
    ''' destpath. On success the full path becomes the high ROM file name; later build and save
    ''' steps strip it back to the bare name.
    ''' </summary>
    Private Sub gen_rom(ByVal fname As String, ByVal romsize_k As Integer)
        ' generate high rom .hex file
        Dim fname_ As String = ""
        If rom_image(65535) <> version Then
            rom_image(65535) = version
            Console.WriteLine("Propeller Version updated")
        End If
        Dim sa As Integer = &HC000
        If romsize_k = 4 Then
            sa = &HF000 ' startr addr if 4k high rom
        End If
        ' The name is lower-cased and given a .hex extension, so "Boot" becomes "boot.hex" in
        ' destpath.
        fname_ = LCase(fname)
        If Not fname_.EndsWith(".hex") Then fname_ &= ".hex"
        fname_ = destpath & "\" & fname_
        If Not gen_hex(fname_, sa) Then Exit Sub
        high_rom_filename = fname_
        custom_rom = True
    End Sub

    ''' <summary>
    ''' Resets every board-related setting to generic values, then overrides the ones that differ
    ''' for the chosen board; each board word and its digit select the same case. Shadows are reset
    ''' first so the whole configuration appears in the next summary. Project name, paths and the
    ''' ROM image are left unchanged.
    ''' </summary>
    Private Sub load_defaults(ByVal targ As String)
        ' load default configuration for given target
        reset_last()
        cogs = 8
        counters = 2
        hub_ram = 32
        high_rom_size = 16
        portb = 0
        char_rom = 1
        video = 1
        pll_multiplier = 16
        pll_divider = 5
        version = 1
        invert_cog_leds = 0
        top_entity_name = "top"
        target = 0
        configuration_device = ""
        target_name = ""
        program_mode = ""
        target_device = ""
        ' Computed before the board case so it matches the generic 16K size; the case that sets a
        ' 4K ROM computes it again, giving $F000.
        rom_address = calc_rom_address()

        Select Case targ
            Case "de0", "nano", "1" ' terasic de0-nano
                target = 1
                target_name = "Terasic DE0-Nano"
                target_device = "Altera Cyclone IV - EP4CE22F17C6"
                program_mode = "JTAG"
                configuration_device = "EPCS16"
                char_rom = 0


            Case "de2", "2" 'terasic de2
                target = 2
                target_name = "Terasic DE2-115"
                target_device = "Altera Cyclone IV - EP4CE115F29C7"
                program_mode = "Active serial"
                configuration_device = "EPCQ64"

            Case "cv", "3" '  BeMicro CV
                target = 3
                target_name = "BeMicro CV"
                target_device = "Altera Cyclone V - 5CEFA2F23C8"
                program_mode = "JTAG"
                configuration_device = "EPCS16"
                invert_cog_leds = 1
            Case "max10", "4" ' bemicro max 10
                target = 4
                target_name = "BeMicro Max 10"
                target_device = "Altera Max 10 - 10M08DAF484C8GES"
                program_mode = "JTAG"
                configuration_device = "EPCS16 ??"
                cogs = 3
                invert_cog_leds = 1
                video = 0
                char_rom = 0
                high_rom_size = 4
                rom_address = calc_rom_address()
            Case "p123", "5"
                target = 5
                target_name = "Parallax 1-2-3"
                target_device = "Altera Cyclone V - 5C?A7"
                program_mode = "JTAG"
                configuration_device = "EPCS16 ??"

        End Select
    End Sub

    ''' <summary>
    ''' load_hex sets high_rom_filename again, to the full path it opened.
    ''' </summary>
    Private Sub load_default_rom()
        custom_rom = False
        high_rom_filename = "unscrambled.hex"
        load_hex(sourcepath & "\" & high_rom_filename, &HC000)
    End Sub

    Private Sub show_title()
        Console.WriteLine("P1V Toolbox. Version 0.1 by Sample Developer")

    End Sub

    Private Sub show_command_list()
        Console.WriteLine("bye      Exit from program")
        Console.WriteLine("cls      Clear console")
        Console.WriteLine("char     Enable/Disable char rom")
        Console.WriteLine("romsize  Set high tom size in k")
        Console.WriteLine("save     Save project")
        Console.WriteLine("target   Set target FPGA board")
        Console.WriteLine("makerom  Make .hex high tom file")
        Console.WriteLine("loadbin  Load PASM/Spin binary file")
        Console.WriteLine("loadhex  Load HEX file")
        Console.WriteLine("cogs     Set number of cogs")
        Console.WriteLine("ctr      Set number of counters per cog")
        Console.WriteLine("hub      Set hub ram size in k")
        Console.WriteLine("mul      Set PLL multiplier value")
        Console.WriteLine("div      Set PLL divider value")
        Console.WriteLine("leds     Invert cog leds (BeMicro boards)")
        Console.WriteLine("portb    Enable PortB (64 IO)")
        Console.WriteLine("video    Enable/Disable video block")
        Console.WriteLine("build    Build verilog files")
        Console.WriteLine("dump     HEX/ASCII dump of rom contents")
        Console.WriteLine("=        Display current configuration")
        Console.WriteLine("zspin    Fill spin interpreter area with 00's")
        Console.WriteLine("zboot    Fill boot area with 00's")
        Console.WriteLine("zall     Fill high rom with 00's")
        Console.WriteLine("spin     Dump spin area")
        Console.WriteLine("boot     Dummp boot area")
        Console.WriteLine("ver      Set propeller Version number")
        Console.WriteLine("dest     Set destination path")
        Console.WriteLine("src      Set source path")
        Console.WriteLine("path     Show Source/Dest paths")
        Console.WriteLine("top      Set top entity name")
        Console.WriteLine("text     Insert ascii text into rom image")
        Console.WriteLine("name     Set project name")
        Console.WriteLine("files    List saved projects")
    End Sub

    Private Sub reset_last()
        'reset all last_ variables to force display of current configuration at next command
        last_project_name = "?"
        last_target_name = "?"
        last_target_device = "?"
        last_config_device = "?"
        last_program_mode = "?"
        last_cogs = -1
        last_counters = -1
        last_hub_ram = -1
        last_video = -1
        last_portb = -1
        last_version = -1
        last_high_rom_filename = "?"
        last_mul = -1
        last_div = -1
        last_rom_size = -1
        last_char_rom = -1
        last_leds = -1
        last_top = "?"
        last_dest = "?"
        last_src = "?"

    End Sub

    Private Sub update_last()
        ' copy current configuration configuration to saved (last) configuration
        last_cogs = cogs
        last_counters = counters
        last_version = version
        last_mul = pll_multiplier
        last_div = pll_divider
        last_high_rom_filename = high_rom_filename
        last_hub_ram = hub_ram
        last_leds = invert_cog_leds
        last_video = video
        last_char_rom = char_rom
        last_rom_size = high_rom_size
        last_top = top_entity_name
        last_config_device = configuration_device
        last_target_name = target_name
        last_program_mode = program_mode
        last_target_device = target_device
        last_portb = portb
        last_project_name = project_name
        last_dest = destpath
        last_src = sourcepath
    End Sub

    ''' <summary>
    ''' Builds the summary text instead of printing it, so the same report can go to the console,
    ''' the change log and the top of each generated file, each with its own prefix. At the end
    ''' update_last copies every setting into its shadow. A second call therefore returns nothing
    ''' unless shadows are reset in between, which is why the build steps call reset_last first.
    ''' </summary>
    Private Function p1_config(Optional ByVal comment As String = "") As String
        ' show summary of current configuration
        Dim clock_mhz As Single ' used to force single precision calualtions or integer dividend will truncate single calulation
        Dim change As Boolean
        Dim a As String = ""
        If last_src <> sourcepath Then a &= (comment & "Source path : " & sourcepath & vbCrLf)
        If last_project_name <> project_name Then a &= (comment & "Project name : " & project_name & vbCrLf)
        If last_dest <> destpath Then
            a &= (comment & "Destination : " & destpath & vbCrLf)
            last_dest = destpath
        End If
        If last_target_name <> target_name Then
            a &= (comment & "Target : " & target_name & vbCrLf)
            last_target_name = target_name
        End If
        If last_target_device <> target_device Then a &= (comment & "Device : " & target_device & vbCrLf)
        If last_program_mode <> program_mode Then a &= (comment & "Program mode : " & program_mode & vbCrLf)
        If last_config_device <> configuration_device Then a &= (comment & "Configuration device : " & configuration_device & vbCrLf)
        If last_top <> top_entity_name Then
            a &= (comment & "Top entity name : " & top_entity_name & vbCrLf)
            last_top = top_entity_name
        End If
        If last_cogs <> cogs Then a &= (comment & "Cogs = " & cogs.ToString & vbCrLf)
        If last_counters <> counters Then
            a &= (comment & "Counters = " & counters.ToString & vbCrLf)
            last_counters = counters
        End If
        If last_video <> video Then a &= (comment & "Video is " & sw_stat(video) & vbCrLf)
        If last_char_rom <> char_rom Then a &= (comment & "Character rom is " & sw_stat(char_rom) & vbCrLf)
        If last_hub_ram <> hub_ram Then
            a &= (comment & "Hub ram " & hub_ram.ToString & "k" & vbCrLf)
            last_hub_ram = hub_ram
        End If
        If last_rom_size <> high_rom_size Then
            ' For example a 4K ROM prints "High ROM size = 4k ($F000 to $FFFF)".
            a &= (comment & "High ROM size = " & high_rom_size.ToString & "k ")
            a &= ("($" & Hex(rom_address) & " to $FFFF)" & vbCrLf)
        End If
        If last_high_rom_filename <> high_rom_filename Then
            a &= (comment)
            If custom_rom Then a &= ("Custom ")
            a &= ("High_ROM filename : " & high_rom_filename & vbCrLf)
        End If
        If last_portb <> portb Then
            a &= (comment & "PortB (64 I/O) is " & sw_stat(portb) & vbCrLf)
        End If
        If last_version <> version Then
            a &= (comment & "Propeller Version number = " & version.ToString & vbCrLf)
        End If


        If last_mul <> pll_multiplier Then
            a &= (comment & "PLL multipler = " & pll_multiplier.ToString & vbCrLf)
            last_mul = pll_multiplier
            ' The clock line is printed whenever either PLL value changed.
            change = True ' flag change in pll mul or div values
        End If

        If last_div <> pll_divider Then
            a &= (comment & "PLL divider = " & pll_divider.ToString & vbCrLf)
            change = True
        End If

        ' With a divider of 0, clock_mhz stays 0.
        If pll_divider <> 0 Then
            ' The L suffix makes the product a Long; as an Integer, 50000000 times any multiplier
            ' from 43 up would pass the Integer range. With the default 16 and 5 this gives 160
            ' MHz, printed with half of it (80 MHz) in brackets.
            clock_mhz = (50000000L * pll_multiplier) / pll_divider
            clock_mhz = clock_mhz / 1000000
        End If

        If change Then
            a &= (comment & "Clock frequency = " & clock_mhz.ToString & " MHz (" & (clock_mhz / 2).ToString & " MHz)" & vbCrLf)
        End If

        If last_leds <> invert_cog_leds Then
            a &= (comment & "Invert Cog LEDS is " & sw_stat(invert_cog_leds) & vbCrLf)
        End If

        update_last()
        Return a
    End Function

    ''' <summary>
    ''' 16 gives 65536 - 16384 = 49152 ($C000), and 4 gives 61440 ($F000).
    ''' </summary>
    Private Function calc_rom_address() As Integer
        Return 65536 - (high_rom_size * 1024)
    End Function

    ''' <summary>
    ''' Clamps the settings in a fixed order: cogs first, then counters against video, then hub RAM,
    ''' then the space left for ROMs. A 48K hub turns the character ROM off. A 56K or 60K hub also
    ''' cuts the high ROM to 4K: 48K hub plus 16K ROM fill 64K exactly, and 60K plus 4K does too.
    ''' </summary>
    Private Sub config_check()
        'check that config parameters are allowed to fit target device
        If cogs < 1 Then
            cogs = 1
            Console.WriteLine("Minimum is 1 cog")
        End If

        If cogs > 8 Then
            cogs = 8
            Console.WriteLine("Maximum is 8 cogs")
        End If

        ' video is 1 or 0 and the comparison gives True (-1), so the And is nonzero only when
        ' video is on and counters exceed 2.
        If (video And (counters > 2)) Then
            Console.WriteLine("Maximum of 2 counters per cog with Video enabled")
            counters = 2
        End If

        If (video = 0) And (counters > 4) Then
            Console.WriteLine("Maximum of 4 counters allowed per cog")
            counters = 4

        End If

        ' Any other size, including 0 from text that is not a number, sets hub RAM back to 32K.
        Select Case hub_ram
            Case 32, 48, 56, 60
            Case Else
                Console.WriteLine("Invalid hub ram size. Valid sizes are 32,48,56 and 60")
                hub_ram = 32

        End Select

        If hub_ram > 32 And char_rom Then
            Console.WriteLine("Char ROM disabled to fit hub ram")
            char_rom = 0
        End If

        ' The message and the custom flag apply only when the ROM is 16K; the block below forces
        ' 4K for any hub over 48K whatever the size was.
        If hub_ram > 48 And high_rom_size = 16 Then
            Console.WriteLine("Hugh ROM size reduced to 4K to fit hub ram")
            high_rom_size = 4
            custom_rom = True
        End If

        If hub_ram > 32 Then
            char_rom = 0
        End If

        If hub_ram > 48 Then
            high_rom_size = 4
        End If
        ' Computed last so it reflects any ROM size reduction above.
        rom_address = calc_rom_address()

    End Sub

    ''' <summary>
    ''' Prints 16 bytes per row in hex followed by their characters, with an empty line before each
    ''' 256-byte boundary. The start is rounded down to 16, and output stops at $FFFF whatever the
    ''' finish address is.
    ''' </summary>
    Private Sub dump(ByVal start_addr As Integer, ByVal finish_addr As Integer)
        ' dump rom image between given limits
        Dim a As String
        Dim x As Integer
        Dim rom As String = ""
        start_addr = start_addr And &HFFF0
        For x = start_addr To finish_addr
            If x > &HFFFF Then Exit For
            If (x And &HFF) = 0 Then Console.WriteLine()
            If (x And &HF) = 0 Then
                a = Hex(x) & ": "
                ' Pads the address to four hex digits, so "10: " becomes "0010: ".
                a = StrDup(6 - Len(a), "0") & a
                Console.Write(a)
            End If
            ' Control codes below $20 and bytes above $7F show as dots.
            If ((rom_image(x) < &H20) Or (rom_image(x) > &H7F)) Then ' print char if not alhabetic else (.) dot
                rom &= "."
            Else
                rom &= Chr(rom_image(x))
            End If
            a = Hex(rom_image(x))
            If rom_image(x) < 16 Then a = "0" & a
            a &= " "
            Console.Write(a)
            ' The character column is printed only when a row reaches its 16th byte.
            If (x And &HF) = 15 Then
                Console.WriteLine(rom) : rom = ""
            End If
        Next
        Console.WriteLine()
    End Sub

    ''' <summary>
    ''' Runs the whole build: make sure destpath exists, offer to save a modified ROM, copy the
    ''' unchanged support files, open the change log as file 2, then run the six template steps in
    ''' order. The first step that fails closes the change log and stops the build; files written
    ''' before it remain.
    ''' </summary>
    Private Sub build_verilog_code()
        ' build verilog code from templates
        Dim rom_start_addr As Integer = &HC000

        ' check for target  folder
        If Not My.Computer.FileSystem.DirectoryExists(destpath) Then
            Try
                My.Computer.FileSystem.CreateDirectory(destpath)
                Console.WriteLine(destpath & " created")
            Catch ex As Exception
                Console.WriteLine(ex.Message)
                Exit Sub
            End Try
        End If

        ' Matches gen_hex, which writes from this address up to $FFFF, so a 4K ROM file holds
        ' $F000-$FFFF.
        If high_rom_size = 4 Then
            rom_start_addr = &HF000
        End If

        ' check for high rom modification before build
        If custom_rom Then
            Dim a As String
            Console.Write("ROM modified. Save as " & Chr(34) & destpath & "\" & strip_filename(high_rom_filename) & Chr(34) & " (y or n)?")
            a = Console.ReadLine()
            ' Any answer other than lower-case "y" stops the build before any file is copied.
            If a = "y" Then
                If Not gen_hex(destpath & "\" & strip_filename(high_rom_filename), rom_start_addr) Then Exit Sub
            Else
                Console.WriteLine("Build terminated.")
                Exit Sub
            End If
        End If

        ' copy required files
        If Not copyfile("tim.tdf") Then Exit Sub
        If Not copyfile("tim.inc") Then Exit Sub
        If Not copyfile("cog_alu.v") Then Exit Sub
        If Not copyfile("cog_ram.v") Then Exit Sub
        If Not copyfile("cog_vid.v") Then Exit Sub
        ' The stock ROM is copied only when no custom image was saved above; hub_rom_low.hex is
        ' copied only when video is on.
        If Not custom_rom AndAlso Not copyfile("unscrambled.hex") Then Exit Sub
        If video AndAlso Not copyfile("hub_rom_low.hex") Then Exit Sub

        Try ' create change log file 
            ' File 2 stays open across all build steps, and copy_line, modify_line and
            ' comment_line write their log entries to it.
            FileOpen(2, destpath & "\change_log.txt", OpenMode.Output)
        Catch ex As Exception
            Console.WriteLine(emsg & ex.Message)
            Exit Sub
        End Try
        ' Resetting the shadows makes p1_config return the full configuration for the log.
        reset_last()
        Print(2, p1_config("** ") & vbCrLf)

        If Not build_top() Then FileClose(2) : Exit Sub
        If Not build_dig() Then FileClose(2) : Exit Sub
        If Not build_cog() Then FileClose(2) : Exit Sub
        If Not build_cog_ctr() Then FileClose(2) : Exit Sub
        If Not build_hub_mem() Then FileClose(2) : Exit Sub
        If Not build_hub() Then FileClose(2) : Exit Sub

        FileClose(2)
        Console.WriteLine("Build complete.")

    End Sub

    ''' <summary>
    ''' Returns True when the file is already in destpath or was copied, and False after showing the
    ''' error when the copy fails.
    ''' </summary>
    Private Function copyfile(ByVal fname As String) As Boolean
        If Not My.Computer.FileSystem.FileExists(destpath & "\" & fname) Then
            Try
                My.Computer.FileSystem.CopyFile(sourcepath & "\" & fname, destpath & "\" & fname)
            Catch ex As Exception
                Console.WriteLine(ex.Message)
                Return False
            End Try
            Console.WriteLine(destpath & "\" & fname & " copied Ok")
        End If
        Return True
    End Function

    ''' <summary>
    ''' Reads HEX records whose address field is a 32-bit word address, so each address is
    ''' multiplied by 4 to get a byte offset: ":20000800..." stores its 32 data bytes from offset
    ''' 32. All data goes into a local buffer first, then each group of four bytes is copied to dest
    ''' in reverse order, so 11 22 33 44 land as 44 33 22 11. Only the length, address and data
    ''' fields are read; the end record has length 0 and adds nothing.
    ''' </summary>
    Public Function load_hex(ByVal fn As String, ByVal dest As Integer) As Boolean
        ' load rom image from .hex format file
        Dim rom_file(66000) As Byte
        Dim rx, bytecount As Integer
        Dim aa, bb, cc, dd As Byte
        Dim x, fx As Integer
        Dim temp_ As String
        ' FreeFile picks an unused number, so loading works while load_project holds file 1 open
        ' for a project that contains a loadhex line.
        fx = FreeFile()
        If Not fn.EndsWith(".hex") Then fn &= ".hex"
        Console.Write("Loading " & fn & " .. ")
        Try
            FileOpen(fx, fn, OpenMode.Input)
        Catch ex As Exception
            Console.WriteLine("Failed")
            Console.WriteLine(ex.Message)
            Return False
        End Try

        'load file
        Do Until EOF(fx)
            temp_ = LineInput(fx)
            x = Val("&h" & Mid(temp_, 4, 4)) * 4
            bytecount = Val("&h" & Mid(temp_, 2, 2))
            For y = 0 To bytecount - 1
                rom_file(x + y) = Val("&h" & Mid(temp_, 10 + (y * 2), 2))
                ' rx counts every data byte read, and the copy below takes the first rx buffer
                ' bytes. These match the records only when the records start at offset 0 and leave
                ' no gaps.
                rx += 1
            Next
        Loop
        FileClose(fx)
        Console.Write("@$" & Hex(dest) & " " & rx.ToString & " bytes .. ")
        ' unscramble image here.
        For x1 = 0 To rx - 1 Step 4
            aa = rom_file(x1)
            bb = rom_file(x1 + 1)
            cc = rom_file(x1 + 2)
            dd = rom_file(x1 + 3)
            ' Groups that would pass $FFFF are skipped, so loading a 16K file at $F000 keeps only
            ' its first 4K.
            If (x1 + dest + 3) < &H10000 Then
                rom_image(dest + x1) = dd
                rom_image(dest + x1 + 1) = cc
                rom_image(dest + x1 + 2) = bb
                rom_image(dest + x1 + 3) = aa
            End If
        Next
        Console.WriteLine("Ok")
        ' The loaded file becomes the high ROM file name even when dest is not $C000.
        high_rom_filename = fn
        Return True
    End Function

    ''' <summary>
    ''' Writes the ROM image from sa to $FFFF as HEX records of 32 bytes each. The record address
    ''' restarts at 0 whatever sa is, so a 16K ROM gives 512 records and a 4K ROM gives 128.
    ''' Returns False when the file cannot be created.
    ''' </summary>
    Public Function gen_hex(ByVal fname As String, ByVal sa As Integer) As Boolean
        ' generate hub mem .hex file
        Dim total, check, aa, bb As Integer
        Dim cv, rom As String
        rom = ""
        bb = sa
        aa = 0
        For x = sa To &HFFFF Step 32
            rom &= (":20")
            ' The checksum starts at minus the record length ($20), then the two address bytes and
            ' every data byte are subtracted; record type 00 adds nothing. Masking with $FF leaves
            ' the two's complement of the byte sum.
            check = -32
            check = (check - (Int(aa / 4 / 256))) ' step 1 of checksum
            check = (check - ((aa / 4) And &HFF)) ' step 2
            ' aa counts the bytes written, so aa / 4 is the word address: records are numbered
            ' 0000, 0008, 0010 and so on, and load_hex multiplies them back by 4.
            cv = Hex(aa / 4)
            ' A nonzero pad length counts as True, so the address is padded to four hex digits.
            If (4 - Len(cv)) Then cv = StrDup(4 - Len(cv), "0") & cv
            rom &= (cv & "00")
            For y = 0 To 7
                ' Each word is written from its highest byte address down, reversing its bytes;
                ' this undoes the swap that load_hex does.
                For z = 3 To 0 Step -1
                    check -= rom_image(bb + z)
                    cv = Hex(rom_image(bb + z))
                    If (Len(cv)) = 1 Then cv = "0" & cv
                    rom &= (cv)
                    aa += 1
                Next
                bb += 4
                total += 4
            Next
            check = check And &HFF
            cv = Hex(check)
            If (Len(cv)) = 1 Then cv = "0" & cv
            rom &= (cv & vbCrLf)
        Next
        ' End-of-file record, which load_hex reads as length 0.
        rom &= (":00000001FF" & vbCrLf)

        Try
            ' File number 1 is used directly, so gen_hex must run while no other file is open as
            ' 1.
            FileOpen(1, fname, OpenMode.Output)
        Catch ex As Exception
            Console.WriteLine(ex.Message)
            Return False
        End Try
        Print(1, rom)
        FileClose(1)
        Console.Write(fname & " saved")
        Console.WriteLine(" in " & total.ToString & " bytes.")
        Return True

    End Function

    ''' <summary>
    ''' Reads the whole .binary file into memory and copies it into the ROM image from st, skipping
    ''' the first 24 bytes of the file, so the byte at file offset 24 lands at st. Copying stops at
    ''' $FFFF with a message. The image is then marked custom and its file name set to
    ''' custom_rom.hex, which a later build offers to save it as.
    ''' </summary>
    Public Sub load_binary_file(ByVal fname As String, ByVal st As Integer)
        ' load pasm/spin binary image - incomplete.
        Dim ba() As Byte
        Dim tx As Long
        Dim hs, ls As Long
        Dim x1 As Integer
        Dim rom_temp As String
        Dim hs_word, ls_word As String
        Dim bad_start As Integer

        If Not fname.EndsWith(".binary") Then fname &= ".binary"
        Try
            ba = My.Computer.FileSystem.ReadAllBytes(fname)
        Catch ex As Exception
            Console.WriteLine(ex.Message)
            Exit Sub
        End Try
        For x = 1 To ba.Length / 4
            tx = 0
            For x1 = 3 To 0 Step -1
                tx = tx << 8
                tx += ba(x1 + bad_start)
            Next
            bad_start += 4
            rom_temp = Hex(tx)
            x1 = 8 - Len(rom_temp)
            If x1 Then
                rom_temp = StrDup(x1, "0") & rom_temp
            End If
            hs_word = Hex(hs)
            x1 = 8 - Len(hs_word)
            If x1 Then
                hs_word = StrDup(x1, "0") & hs_word
            End If
            ls_word = Hex(ls)
            x1 = 8 - Len(ls_word)
            If x1 Then
                ls_word = StrDup(x1, "0") & ls_word
            End If
        Next
        ' The 24-byte skip is 6 words of 4 bytes.
        x1 = 6
        x1 = x1 * 4
        ' Runs once for each byte after the skipped start, so a 100-byte file loads 76 bytes.
        For x = 0 To ba.Length - (x1 + 1)
            If x + st > &HFFFF Then
                Console.WriteLine(fname & " truncated: " & (ba.Length - x1).ToString & " bytes past $FFFF not loaded")
                Exit For
            Else
                rom_image(st + x) = ba(x1)
                x1 += 1
            End If
        Next
        custom_rom = True
        high_rom_filename = "custom_rom.hex"


        Console.WriteLine(fname & " loaded OK")
    End Sub

    ''' <summary>
    ''' "ab" followed by a tab becomes "ab" plus 2 spaces, reaching column 4; a tab after 4
    ''' characters adds a full 4 spaces, reaching column 8.
    ''' </summary>
    Private Function remove_tabs(ByVal i As String) As String
        ' replace tabs with spaces up to the next multiple of 4 columns
        Dim x As Char
        Dim z As Integer
        Dim temp As String = ""
        For y = 1 To i.Length
            x = Mid(i, y, 1)
            If x = ControlChars.Tab Then
                z = Len(temp)
                z = ((Int(z / 4)) + 1) * 4
                z -= Len(temp)
                temp = temp & StrDup(z, " ")
            Else
                temp &= x
            End If
        Next
        Return temp
    End Function

    ''' <summary>
    ''' Reads the template into temp with tabs expanded and writes a numbered listing into
    ''' sourcepath. It then writes the header, the configuration and the template lines to the
    ''' output file; the other build steps follow the same pattern. Template ranges must go out in
    ''' ascending order because each call appends to the file. When modify_line repeats a line that
    ''' copy_line already wrote, the changed line is added after the original, for example a second
    ''' set of port B signals; when the line was not copied, the changed line replaces it.
    ''' </summary>
    Private Function build_top() As Boolean
        ' build the top entity file
        Dim s As String
        code_comment = "-- "
        lx = 0

        Try
            FileOpen(1, sourcepath & "\" & "top.tdf", OpenMode.Input)
        Catch ex As Exception
            Console.WriteLine(emsg & ex.Message)
            Return False
        End Try

        ' Lines are stored from index 1, so the indices passed below are the template's own line
        ' positions.
        Do Until EOF(1)
            lx += 1
            temp(lx) = LineInput(1)
            temp(lx) = remove_tabs(temp(lx))

        Loop

        FileClose(1)
        Try
            ' The listing puts a number such as "   12 |" before each line, so the indices used
            ' below can be matched against the template text.
            FileOpen(1, sourcepath & "\_top.txt", OpenMode.Output)
        Catch ex As Exception
            Console.WriteLine(emsg & ex.Message)
            Return False
        End Try
        For y1 = 1 To lx
            Print(1, line_num(y1) & temp(y1) & vbCrLf)
        Next
        FileClose(1)
        ' The output file takes the top entity name, with .tdf added when missing.
        s = top_entity_name
        If Not s.EndsWith(".tdf") Then s &= ".tdf"
        ' Starts this file's section in the change log; copy_line, modify_line and comment_line
        ' then add to it.
        Print(2, StrDup(80, "*") & vbCrLf & "File : " & s & vbCrLf)
        Try
            FileOpen(1, destpath & "\" & s, OpenMode.Output)
        Catch ex As Exception
            Console.WriteLine(emsg & ex.Message)
            Return False
        End Try
        Print(1, header(code_comment) & vbCrLf)
        ' The change log call in build_verilog_code already synced the shadows, so they are reset
        ' again to get the full configuration.
        reset_last()
        Print(1, p1_config("-- ") & vbCrLf)
        copy_line(1, 8)
        modify_line(New String() {"top", top_entity_name}, 9)


        copy_line(10, 15)
        ' PortB condition
        reason = "PortB"
        If portb Then
            modify_line(New String() {"io ", "iob"}, 15)
        End If

        copy_line(16, 25)
        ' clk frequency
        reason = "Clock speed"
        ' Puts the configured multiplier and divider in place of the default 16 and 5; each
        ' replacement hits every occurrence of that text in the line.
        modify_line(New String() {"16", pll_multiplier.ToString}, 26)
        modify_line(New String() {"5", pll_divider.ToString}, 27)

        copy_line(28, 35) ' clkfreqdiv
        reason = "PortB"
        If portb Then
            modify_line(New String() {"pin ", "pinb"}, 35)
        End If
        copy_line(36, 67)
        If portb Then
            ' Pairs are applied in order, each to the result of the pair before it, so a later
            ' keyword also matches text that an earlier replacement created.
            modify_line(New String() {"io", "iob", "pin_in", "pin_inb", "pin[", "pinb[", "pin_out", "pin_outb", "pin_dir", "pin_dirb"}, 61, 67)
        End If

        copy_line(68, 70) ' input clk
        ' invert cog leds for bemicro
        reason = "Invert cog leds"
        ' Puts "!" before core in the LED line so the LED outputs are inverted.
        If invert_cog_leds Then
            modify_line(New String() {"core", "!core"}, 71)
        Else
            copy_line(71)
        End If

        copy_line(72, lx)
        FileClose(1)
        Console.WriteLine(destpath & "\" & s & " build OK")
        Return True
    End Function

    ''' <summary>
    ''' Follows the build_top pattern with "// " comments. The first port B block always writes
    ''' renamed copies of its four template lines; the other port B edits run only when port B is
    ''' on. The cog count replaces the default 8 in its line.
    ''' </summary>
    Private Function build_dig() As Boolean
        ' build dig.v file
        code_comment = "// "
        lx = 0

        Try
            FileOpen(1, sourcepath & "\dig.v", OpenMode.Input)
        Catch ex As Exception
            Console.WriteLine(emsg & ex.Message)
            Return False
        End Try

        Do Until EOF(1)
            lx += 1
            temp(lx) = LineInput(1)
            temp(lx) = remove_tabs(temp(lx))
        Loop

        FileClose(1)
        Try
            FileOpen(1, sourcepath & "\_dig.txt", OpenMode.Output)
        Catch ex As Exception
            Console.WriteLine(emsg & ex.Message)
            Return False
        End Try
        For y1 = 1 To lx
            Print(1, line_num(y1) & temp(y1) & vbCrLf)
        Next
        FileClose(1)

        Print(2, StrDup(80, "*") & vbCrLf & "File : dig.v" & vbCrLf)
        Try
            FileOpen(1, destpath & "\dig.v", OpenMode.Output)
        Catch ex As Exception
            Console.WriteLine(emsg & ex.Message)
            Return False
        End Try
        Print(1, header("// ") & vbCrLf)
        reset_last()
        Print(1, p1_config("// ") & vbCrLf)
        copy_line(1, 39)
        reason = "PortB"
        modify_line(New String() {"pin_in", "pin_inb", "_out", "_outb", "dir", "dirb"}, 36, 39)
        copy_line(40, 86)
        reason = "PortB"
        If portb Then
            modify_line(New String() {"outx", "outxb", "dirx", "dirxb"}, 84, 86)
        End If
        copy_line(87, 88) ' cogs enable
        reason = "cogs"
        modify_line(New String() {"8", cogs.ToString}, 89)
        copy_line(90, 112)
        reason = "PortB"
        If portb Then
            ' With port B on, the ");" ending this line becomes ",". The renamed copies of the
            ' block then follow and close the list with their own ");".
            modify_line(New String() {");", ","}, 113)
            modify_line(New String() {"pin_in", "pin_inb", "pin_out", "pin_outb", "outx", "outxb", "dirx", "dirxb", "pin_dir", "pin_dirb"}, 111, 113)
        Else
            copy_line(113)
        End If
        copy_line(114, 156)
        If portb Then
            modify_line(New String() {"pin_out", "pin_outb", "pin_dir", "pin_dirb", "outx", "outxb", "dirx", "dirxb"}, 154, 156)
        End If
        copy_line(157, lx)
        FileClose(1)
        Console.WriteLine(destpath & "\dig.v build OK")
        Return True
    End Function

    ''' <summary>
    ''' The largest step: lines for counters, video and port B are copied, commented out or repeated
    ''' with renamed signals, and the pin output assignment is generated from scratch. Counters c
    ''' and d are made from copies of the counter b block with ctrb, frqb, phsb and pllb renamed,
    ''' one copy for each extra counter.
    ''' </summary>
    Private Function build_cog() As Boolean
        ' build cog .v file
        Dim s() As String
        Dim sv As String
        code_comment = "// "
        lx = 0

        Try
            FileOpen(1, sourcepath & "\cog.v", OpenMode.Input)
        Catch ex As Exception
            Console.WriteLine(emsg & ex.Message)
            Return False
        End Try

        Do Until EOF(1)
            lx += 1
            temp(lx) = LineInput(1)
            temp(lx) = remove_tabs(temp(lx))


        Loop

        FileClose(1)

        Try
            FileOpen(1, sourcepath & "\_cog.txt", OpenMode.Output)
        Catch ex As Exception
            Console.WriteLine(emsg & ex.Message)
            Return False
        End Try
        For y1 = 1 To lx
            Print(1, line_num(y1) & temp(y1) & vbCrLf)
        Next
        FileClose(1)

        Print(2, StrDup(80, "*") & vbCrLf & "File : cog.v" & vbCrLf)
        Try
            FileOpen(1, destpath & "\cog.v", OpenMode.Output)
        Catch ex As Exception
            Console.WriteLine(emsg & ex.Message)
            Return False
        End Try
        Print(1, header("// ") & vbCrLf)
        reset_last()
        Print(1, p1_config("// ") & vbCrLf)
        copy_line(1, 152)
        ' A counter count of 0 comments out this line, and video off comments out the next one;
        ' nonzero values keep them.
        If counters Then
            copy_line(153)
        Else
            reason = "Counters"
            comment_line(153)
        End If
        If video Then
            copy_line(154)
        Else
            reason = "video"
            comment_line(154)
        End If
        copy_line(155, 187)
        reason = "PortB ***"
        If portb = 0 Then
            copy_line(188)
        Else
            ' With port B on a comma is added, so the port B copies that follow continue the port
            ' list.
            Print(1, temp(188) & ",  " & code_comment & marker & "comma added" & vbCrLf)
        End If
        reason = "PortB"
        If portb Then
            modify_line(New String() {"pin_in", "pin_inb", "pin_out", "pin_outb", "pin_dir", "pin_dirb"}, 185, 188)
        End If
        copy_line(189, 297)
        ' Always writes renamed copies of these two lines for the b port registers, with their hex
        ' codes changed.
        modify_line(New String() {"outa", "outb", "h4", "h5", "dira", "dirb", "h6", "h7"}, 296, 297)

        copy_line(298, 303)
        If video Then
            copy_line(304, 306)
        Else
            comment_line(304, 306)
        End If
        ' Each extra counter adds three lines built from the same template line, with the setter
        ' renamed and, in most of them, the hex codes changed; with 4 counters six lines are
        ' added.
        If counters > 2 Then
            reason = "counter c"
            modify_line(New String() {"setscl", "setctrc", "hF", "h0"}, 305)
            modify_line(New String() {"setscl", "setfrqc", "hF", "h2"}, 305)
            modify_line(New String() {"setscl", "setphsc", "hF", "he"}, 305)
        End If

        If counters > 3 Then
            reason = "counter d"
            modify_line(New String() {"setscl", "setctrd", "hF", "h1"}, 305)
            modify_line(New String() {"setscl", "setfrqd", "hF", "h3"}, 305)
            modify_line(New String() {"setscl", "setphsd"}, 305)
        End If


        copy_line(307, 332)
        reason = "PortB"
        modify_line(New String() {"outa", "outb", "dira", "dirb"}, 330, 332)
        copy_line(333, 342)
        If portb Then
            modify_line(New String() {"outa", "outb", "dira", "dirb"}, 333, 342)
        End If
        reason = "Counters disabled"
        copy_line(343, 345)
        If counters Then
            copy_line(346, 347)
            reason = "PortB"
            If portb Then
                modify_line(New String() {"out", "outb"}, 347)
            End If
            copy_line(348, 357)
            If portb Then
                modify_line(New String() {"pin_in", "pin_inb"}, 357)
            End If
            copy_line(358, 359)
            If portb Then
                modify_line(New String() {"pin_out", "pin_outb"}, 359)
            End If
            copy_line(360, 361)
        Else
            comment_line(346, 361)
        End If

        ' support for 2 counters only ctra,ctrb
        If counters > 1 Then
            reason = "PortB"
            copy_line(362, 363)
            If portb Then
                modify_line(New String() {"out", "outb"}, 363)
            End If
            copy_line(364, 373)
            If portb Then
                modify_line(New String() {"pin_in", "pin_inb"}, 373)
            End If
            copy_line(374, 375)
            If portb Then
                modify_line(New String() {"pin_out", "pin_outb"}, 375)
            End If
            copy_line(376, 377)
        Else
            reason = "Counters"
            comment_line(362, 377)
        End If

        ' support for counter c if required
        reason = "Counter C"
        ' Counter C repeats the counter b block just written with b names changed to c; where port
        ' B is on, further copies with port B pin names are added.
        If counters > 2 Then
            s = New String() {"ctrb", "ctrc", "phsb", "phsc"}
            modify_line(s, 362, 363)
            If portb Then
                modify_line(New String() {"_out", "_outb", "ctrb", "ctrc"}, 363)
            End If
            s = New String() {"ctrb", "ctrc", "_out", "_outb"}
            modify_line(New String() {"pllb", "pllc"}, 364)
            s = New String() {"ctrb", "ctrc", "frqb", "frqc", "phsb", "phsc"}
            modify_line(s, 365, 373)
            If portb Then
                modify_line(New String() {"_in", "_inb"}, 373)
            End If

            modify_line(s, 374, 375)
            If portb Then
                modify_line(New String() {"ctrb", "ctrc", "_out", "_outb"}, 375)
            End If
            modify_line(New String() {"pllb", "pllc"}, 376, 377)
        End If


        ' support for counter d if required
        reason = "Counter D"
        ' With 4 counters this block and the counter C block both run, so counters c and d both
        ' follow counter b.
        If counters > 3 Then
            s = New String() {"ctrb", "ctrd", "phsb", "phsd"}
            modify_line(s, 362, 363)
            If portb Then
                modify_line(New String() {"_out", "_outb", "ctrb", "ctrd"}, 363)
            End If
            s = New String() {"ctrb", "ctrd", "_out", "_outb"}
            modify_line(New String() {"pllb", "plld"}, 364)
            s = New String() {"ctrb", "ctrd", "frqb", "frqd", "phsb", "phsd"}
            modify_line(s, 365, 373)
            If portb Then
                modify_line(New String() {"_in", "_inb"}, 373)
            End If
            modify_line(s, 374, 375)
            If portb Then
                modify_line(New String() {"ctrb", "ctrd", "_out", "_outb"}, 375)
            End If
            modify_line(New String() {"pllb", "plld"}, 376, 377)

        End If

        reason = "Counters"
        If counters Then
            copy_line(378, 382)
        Else
            comment_line(378, 382)
        End If

        reason = "Video disabled"
        If video Then
            copy_line(383, 399)
        Else
            comment_line(383, 399)
        End If
        copy_line(400, 423)
        If portb Then
            reason = "PortB"
            modify_line(New String() {"pin_in", "pin_inb", "F2", "F3"}, 423)
        End If
        reason = "Counters"
        If counters Then
            copy_line(424)
        Else
            comment_line(424)
        End If
        If (counters > 1) Then
            copy_line(425)
        Else
            comment_line(425)
        End If
        ' support for counter c if required
        If (counters > 2) Then
            reason = "Counter C"
            modify_line(New String() {"phsb", "phsc", "FD", "FE"}, 425)
        End If
        ' support for counter d if required
        If counters > 3 Then
            reason = "Counter D"
            modify_line(New String() {"phsb", "phsd", "FD", "FF"}, 425)
        End If

        copy_line(426, 510)
        reason = "PortB"
        ' With port B on, the original line is commented out and a copy selects pin_inb or pin_in
        ' according to c.
        If portb = 0 Then
            copy_line(511)
        Else
            comment_line(511)
            modify_line(New String() {"pin_in", "(c ? pin_inb : pin_in)"}, 511)
        End If
        copy_line(512, 518)
        reason = "Video"
        If video Then
            copy_line(519)
        Else
            comment_line(519)
        End If
        copy_line(520, 526)

        ' generate new verilog to replace line 527 ***
        sv = "assign  pin_out = (outa"
        If counters > 0 Then sv &= (" | ctra_pin_out")
        If counters > 1 Then sv &= (" | ctrb_pin_out")
        If counters > 2 Then sv &= (" | ctrc_pin_out")
        If counters > 3 Then sv &= (" | ctrd_pin_out")
        If video Then sv &= (" | vid_pin_out")
        sv &= (") & dira; " & code_comment & marker & " counters/video" & vbCrLf)

        Print(1, sv)

        ' The change log records the template line that was dropped and the generated one.
        Print(2, StrDup(80, "-") & vbCrLf)
        Print(2, "New line 527 created" & vbCrLf)
        Print(2, temp(527) & vbCrLf)
        Print(2, sv & vbCrLf)

        copy_line(528, 530)
        ' pinb assignment
        If portb Then
            ' The port B version has no video term, so only counters feed pin_outb.
            sv = "assign  pin_outb = (outb"
            If (counters > 0) Then sv = sv & " | ctra_pin_outb"
            If (counters > 1) Then sv = sv & " | ctrb_pin_outb"
            If (counters > 2) Then sv = sv & " | ctrc_pin_outb"
            If (counters > 3) Then sv = sv & " | ctrd_pin_outb"
            sv = sv & (") & dirb; " & code_comment & marker & " portb/counters/video" & vbCrLf)
            Print(1, sv & vbCrLf)
            reason = "PortB"
            modify_line(New String() {"dira", "dirb", "_dir", "_dirb"}, 529)
        End If

        copy_line(531, lx)

        FileClose(1)
        Console.WriteLine(destpath & "\cog.v build OK")
        Return True
    End Function

    Private Function build_cog_ctr() As Boolean
        ' build cog counter .v file
        Dim s As String
        lx = 0
        code_comment = "// "

        Try
            FileOpen(1, sourcepath & "\cog_ctr.v", OpenMode.Input)
        Catch ex As Exception
            Console.WriteLine(emsg & ex.Message)
            Return False
        End Try

        Do Until EOF(1)
            lx += 1
            temp(lx) = LineInput(1)
            temp(lx) = remove_tabs(temp(lx))
        Loop

        FileClose(1)
        Try
            FileOpen(1, sourcepath & "\_cog_ctr.txt", OpenMode.Output)
        Catch ex As Exception
            Console.WriteLine(emsg & ex.Message)
            Return False
        End Try
        For y1 = 1 To lx
            Print(1, line_num(y1) & temp(y1) & vbCrLf)
        Next
        FileClose(1)

        Print(2, StrDup(80, "*") & vbCrLf & "File : cog_ctr.v" & vbCrLf)
        Try
            FileOpen(1, destpath & "\cog_ctr.v", OpenMode.Output)
        Catch ex As Exception
            Console.WriteLine(emsg & ex.Message)
            Return False
        End Try
        Print(1, header(code_comment) & vbCrLf)
        reset_last()
        Print(1, p1_config(code_comment) & vbCrLf)
        copy_line(1, 37)
        reason = "PortB"
        modify_line(New String() {"_in", "_inb"}, 37)
        copy_line(38, 41)
        modify_line(New String() {"_out", "_outb"}, 41)
        copy_line(42, 72)
        ' generate for portb
        If portb = 0 Then
            copy_line(73)
        Else
            ' Replaces the input sampling line so that bits 14 and 5 of ctr choose pin_inb or
            ' pin_in for each of the two sampled pins; reason still holds "PortB" from above.
            Print(1, "      dly <= {ctr[30] ? (ctr[14] ? pin_inb[ctr[13:9]] : pin_in[ctr[13:9]]) : dly[0], (ctr[5] ? pin_inb[ctr[4:0]] : pin_in[ctr[4:0]])};" & code_comment & marker & reason & vbCrLf)
        End If
        copy_line(74, 105)
        ' generate for portb
        s = "wire [31:0] mask_a = outa << ctr[4:0];" & vbCrLf
        s &= "wire [31:0] mask_b = outb << ctr[13:9];" & vbCrLf
        s &= vbCrLf
        s &= "assign pin_out = !ctr[14] && !ctr[5] ? mask_a | mask_b " & vbCrLf
        s &= "                  :!ctr[14] && ctr[5] ? mask_b" & vbCrLf
        s &= "                  :ctr[14] && !ctr[5] ? mask_a" & vbCrLf
        s &= "                  :32'b0;" & vbCrLf
        Print(1, s & vbCrLf)

        If portb Then
            s = vbCrLf
            s &= "assign pin_outb = ctr[14] && ctr[5] ? mask_a | mask_b " & vbCrLf
            s &= "                  :ctr[14] && !ctr[5] ? mask_b" & vbCrLf
            s &= "                  :!ctr[14] && ctr[5] ? mask_a" & vbCrLf
            s &= "                  :32'b0;" & vbCrLf
            Print(1, s & vbCrLf)
        End If
        copy_line(108, 113)
        reason = "~& changed to ~| (pll bug fix)"
        modify_line(New String() {"~&", "~|"}, 114)
        copy_line(115, lx)
        FileClose(1)
        Console.WriteLine(destpath & "\cog_ctr.v build OK")
        Return True
    End Function

    ''' <summary>
    ''' Resizes hub memory to hub_ram and rewires the high ROM decode. For 48K, 49152 bytes give
    ''' 12288 words, so "8192" becomes 12288, "$7FFF" becomes "$BFFF" and "8191" becomes 12287. The
    ''' high ROM depth and file name come from high_rom_size and high_rom_filename.
    ''' </summary>
    Private Function build_hub_mem() As Boolean
        'Build hub_mem.v file
        Dim s As String
        lx = 0
        Dim hubsize As Integer

        Try
            FileOpen(1, sourcepath & "\hub_mem.v", OpenMode.Input)
        Catch ex As Exception
            Console.WriteLine(emsg & ex.Message)
            Return False
        End Try

        Do Until EOF(1)
            lx += 1
            temp(lx) = LineInput(1)
            temp(lx) = remove_tabs(temp(lx))
        Loop

        FileClose(1)
        Try
            FileOpen(1, sourcepath & "\_hub_mem.txt", OpenMode.Output)
        Catch ex As Exception
            Console.WriteLine(emsg & ex.Message)
            Return False
        End Try
        For y1 = 1 To lx
            Print(1, line_num(y1) & temp(y1) & vbCrLf)
        Next
        FileClose(1)

        Print(2, StrDup(80, "*") & vbCrLf & "File : hub_mem.v" & vbCrLf)
        Try
            FileOpen(1, destpath & "\hub_mem.v", OpenMode.Output)
        Catch ex As Exception
            Console.WriteLine(ex.Message)
            Return False
        End Try

        Print(1, header("// ") & vbCrLf)
        reset_last()
        Print(1, p1_config("// ") & vbCrLf)
        copy_line(1, 37)
        hubsize = hub_ram * 1024
        reason = "hub ram size (" & hub_ram.ToString & "k)"
        ' hubsize / 4 is a Double, but a whole value prints without decimals, for example 12288.
        modify_line(New String() {"8192", (hubsize / 4).ToString, "$7FFF", "$" & Hex(hubsize - 1)}, 38, 39)
        hubsize = (hubsize / 4)
        modify_line(New String() {"8191", (hubsize - 1).ToString}, 40, 44)
        copy_line(45, 49)
        If hub_ram > 32 Then
            reason = "new high rom decode"
            s = "12"
            If hub_ram = 56 Then s = "11"
            If hub_ram = 60 Then s = "10"
            ' The decode range widens as the hub grows: 48K uses a[13:12], 56K a[13:11] and 60K
            ' a[13:10].
            Print(1, "wire rom = &a[13:" & s & "];  " & code_comment & marker & reason & vbCrLf & vbCrLf)
            reason = "decode change"
            modify_line(New String() {"!a[13]", "!rom", "a[12:", "a[13:"}, 50, 83)
        Else
            copy_line(50, 83)
        End If

        ' The character ROM block stays only when char_rom is nonzero; config_check already clears
        ' it for hubs over 32K.
        If char_rom Then
            copy_line(84, 92)
        Else
            comment_line(84, 92)
        End If

        ' hubsize is reused here for the high ROM size in bytes. 4K gives "1024 x 32", a start of
        ' $F000 and a depth of 1023 in place of 4095.
        hubsize = high_rom_size * 1024
        s = "// "
        s &= (hubsize / 4).ToString
        s &= " x 32 rom containing "
        If high_rom_size <> 4 Then
            s &= "sin table, log table,"
        End If
        s &= " booter, and interpreter ($"
        s &= Hex(65536 - hubsize)
        s &= ("..$FFFF)  " & marker & " high rom size" & vbCrLf)
        Print(1, s & vbCrLf)
        reason = "high rom size & file"
        ' strip_filename keeps only the name, so a ROM saved by gen_rom with a full path is
        ' referred to by its file name.
        modify_line(New String() {"hub_rom_high.hex", strip_filename(high_rom_filename), "4095", ((hubsize / 4) - 1).ToString}, 96)
        copy_line(97, 100)
        reason = "high rom deocde"
        If hub_ram = 32 Then
            copy_line(101)
        Else
            modify_line(New String() {"a[13:12] == 2'b11", "rom"}, 101)
        End If
        copy_line(102, 106)
        reason = "decode"
        If hub_ram = 32 Then
            copy_line(107)
        Else
            ' The index that replaces "[1" is 2 for 56K, 3 for 60K and 1 otherwise.
            s = "1"
            If hub_ram = 56 Then s = "2"
            If hub_ram = 60 Then s = "3"
            modify_line(New String() {"[1", "[" & s}, 107)
        End If
        copy_line(108, 110)
        s = "12"
        If hub_ram = 56 Then s = "11"
        If hub_ram = 60 Then s = "10"
        modify_line(New String() {":12", ":" & s}, 111)
        copy_line(112)
        If hub_ram = 32 Then
            copy_line(113)
        Else
            modify_line(New String() {"!mem[1]", "~&mem"}, 113)
        End If
        If char_rom Then
            copy_line(114)
        Else
            comment_line(114)
        End If
        copy_line(115, lx)
        FileClose(1)
        Console.WriteLine(destpath & "\hub_mem.v build OK")
        Return True
    End Function

    ''' <summary>
    ''' Copies hub.v unchanged except for one block, which is commented out and replaced by a single
    ''' marked assignment of mem_q to ramq.
    ''' </summary>
    Private Function build_hub() As Boolean
        ' build hub.v file
        lx = 0

        Try
            FileOpen(1, sourcepath & "\hub.v", OpenMode.Input)
        Catch ex As Exception
            Console.WriteLine(emsg & ex.Message)
            Return False
        End Try

        Do Until EOF(1)
            lx += 1
            temp(lx) = LineInput(1)
            temp(lx) = remove_tabs(temp(lx))
        Loop

        FileClose(1)

        Try
            FileOpen(1, sourcepath & "\_hub.txt", OpenMode.Output)
        Catch ex As Exception
            Console.WriteLine(emsg & ex.Message)
            Return False
        End Try
        For y1 = 1 To lx
            Print(1, line_num(y1) & temp(y1) & vbCrLf)
        Next

        FileClose(1)
        Print(2, StrDup(80, "*") & vbCrLf & "File : hub.v" & vbCrLf)
        Try
            FileOpen(1, destpath & "\hub.v", OpenMode.Output)
        Catch ex As Exception
            Console.WriteLine(ex.Message)
            Return False
        End Try

        Print(1, header("// ") & vbCrLf)
        reset_last()
        Print(1, p1_config("// ") & vbCrLf)
        copy_line(1, 139)
        reason = "unscramble removed"
        comment_line(140, 148)
        Print(1, "wire [31:0] ramq    = mem_q; " & code_comment & marker & "no unscarable" & vbCrLf)
        copy_line(149, lx)
        FileClose(1)
        Console.WriteLine(destpath & "\hub.v build OK")
        Return True
    End Function

    ''' <summary>
    ''' Returns two lines with the given prefix: a generator line and the current date and time. No
    ''' line break follows the second, so callers add one.
    ''' </summary>
    Private Function header(ByVal c As String) As String
        ' create a file header
        Dim s As String
        s = c & "Generated by P1V_Toolbox Version 0.1" & vbCrLf
        s &= c & "Created : " & DateTime.Now
        Return s
    End Function

    ''' <summary>
    ''' Writes the configuration as commands that process_command understands, so load_project can
    ''' replay it. "target" comes first because load_defaults resets every setting and the later
    ''' lines then restore each one. The file ends with "cls" and "=", so loading clears the screen
    ''' and shows the full configuration. Switches are saved as "enabled" or "disabled", which
    ''' [switch] reads back as 1 and 0.
    ''' </summary>
    Private Sub save_project(ByVal fname As String)
        ' save the current project configuration
        Dim pp As String
        If Not fname.EndsWith(".p1v") Then fname &= (".p1v") ' add extension if missing
        pp = sourcepath & "\" & fname
        ' An existing file is overwritten only after a "y" or "Y" answer.
        If My.Computer.FileSystem.FileExists(pp) Then
            Console.Write(pp & " already exists. Overwrite (Y or N) ?")
            'get response
            Dim x As String
            x = Console.ReadLine()
            If LCase(x) <> "y" Then
                Exit Sub
            End If
        End If
        ' create/overwrite file
        FileOpen(1, pp, OpenMode.Output)
        Print(1, "target " & target.ToString & vbCrLf)
        Print(1, "cogs " & cogs.ToString & vbCrLf)
        Print(1, "video" & " " & sw_stat(video) & vbCrLf)
        Print(1, "ctr " & counters.ToString & vbCrLf)
        Print(1, "hub " & hub_ram.ToString & vbCrLf)
        Print(1, "mul " & pll_multiplier.ToString & vbCrLf)
        Print(1, "div " & pll_divider.ToString & vbCrLf)
        Print(1, "portb " & sw_stat(portb) & vbCrLf)
        Print(1, "char " & sw_stat(char_rom) & vbCrLf)
        Print(1, "romsize " & high_rom_size.ToString & vbCrLf)
        Print(1, "leds " & sw_stat(invert_cog_leds) & vbCrLf)
        Print(1, "dest " & destpath & vbCrLf)
        Print(1, "top " & top_entity_name & vbCrLf)
        rom_address = calc_rom_address()
        ' Saved as destpath plus the bare ROM file name and the hex start address, for example
        ' "... unscrambled.hex C000" for a 16K ROM, which matches the two-parameter loadhex form.
        Print(1, "loadhex " & destpath & "\" & strip_filename(high_rom_filename) & " " & Hex(rom_address) & vbCrLf)
        Print(1, "ver " & version.ToString & vbCrLf)
        Print(1, "cls" & vbCrLf)
        Print(1, "=" & vbCrLf)
        FileClose(1)
        ' The name is kept with its .p1v extension.
        project_name = fname
        Console.WriteLine(pp & " saved")

    End Sub

    ''' <summary>
    ''' Replays each nonblank line of the project file through process_command, printing ": " before
    ''' each summary. update_last runs first, so each replayed command reports only what it changes.
    ''' </summary>
    Private Sub load_project(ByVal fname As String)
        ' load project previously saved
        Dim cmd As String
        If Not fname.EndsWith(".p1v") Then fname &= ".p1v"
        Try
            FileOpen(1, sourcepath & "\" & fname, OpenMode.Input)
        Catch ex As Exception
            Console.WriteLine(ex.Message)
            Exit Sub
        End Try
        update_last()
        project_name = fname

        Do Until EOF(1)
            ' Lines are lower-cased, so paths and names replayed from the file are lower case as
            ' well.
            cmd = LCase(LineInput(1))
            If Trim(cmd) <> "" Then
                Console.Write(": ")
                process_command(cmd)

            End If

        Loop

        FileClose(1)
    End Sub

    ''' <summary>
    ''' Writes template lines ls to le, or ls alone, unchanged to file 1 and logs only the range,
    ''' not the text.
    ''' </summary>
    Private Sub copy_line(ByVal ls As Integer, Optional ByVal le As Integer = -1)
        Print(2, StrDup(80, "-") & vbCrLf)
        If le <> -1 Then
            Print(2, "Copied lines " & ls.ToString & " - " & le.ToString & vbCrLf)
        Else
            Print(2, "Copied line " & ls.ToString & vbCrLf)
        End If

        If le = -1 Then le = ls
        For x = ls To le
            Print(1, temp(x) & vbCrLf)
        Next
    End Sub

    ''' <summary>
    ''' For each line, every keyword found is replaced by the word after it, all occurrences at
    ''' once. The change log gets the numbered result, and the output gets it with the marker and
    ''' reason when a keyword matched and the line is not blank. Lines with no match are still
    ''' written, unmarked. Callers use it both to replace lines they skipped and to add second
    ''' copies of lines already copied.
    ''' </summary>
    Private Sub modify_line(ByVal keywords As Array, ByVal ls As Integer, Optional ByVal le As Integer = -1)
        ' replace keyword/replacement pairs in the given lines and mark the modified lines
        Print(2, StrDup(80, "-") & vbCrLf)
        Print(2, "Added/Modified ")
        If le <> -1 Then
            Print(2, "copies of lines " & ls.ToString & " - " & le.ToString)
        Else
            Print(2, "copy of line " & ls.ToString)
        End If
        Print(2, " Reason : " & reason & vbCrLf)

        If le = -1 Then le = ls
        For x = ls To le
            Dim s As String = temp(x)
            Dim cond As Boolean = False
            ' keywords must have an even length: each keyword at an even index, its replacement
            ' right after it.
            For y = 0 To keywords.Length - 1 Step 2
                If s.Contains(keywords(y)) Then
                    s = s.Replace(keywords(y), keywords(y + 1)) ' replace keyword with new word or phrase
                    cond = True
                End If
            Next
            Print(2, line_num(x) & s & vbCrLf)
            If Trim(s) <> "" And cond Then
                s = s & "  " & code_comment & marker & reason
            End If
            Print(1, s & vbCrLf)
        Next
    End Sub

    ''' <summary>
    ''' Right-aligns the number and " |" in six characters: 5 gives "   5 |" and 123 gives " 123 |".
    ''' </summary>
    Private Function line_num(ByVal ln As Integer) As String
        Dim s As String
        s = ln.ToString & " |"
        s = StrDup(6 - Len(s), " ") & s
        Return s
    End Function

    ''' <summary>
    ''' Writes each line after the comment prefix with the marker at its end; empty lines stay empty
    ''' and unmarked. The reason goes only to the change log, together with the original numbered
    ''' text.
    ''' </summary>
    Private Sub comment_line(ByVal ls As Integer, Optional ByVal le As Integer = -1)
        ' comment out the given lines
        Print(2, StrDup(80, "-") & vbCrLf)
        Print(2, "Comment out line")
        If le <> -1 Then
            Print(2, "s " & ls.ToString & " to " & le.ToString)
        Else
            Print(2, " " & ls.ToString)
        End If
        Print(2, " Reason : " & reason & vbCrLf)

        If le = -1 Then le = ls
        For x = ls To le
            If temp(x) <> "" Then
                Print(1, code_comment & temp(x) & "  " & code_comment & marker & vbCrLf)
            Else
                Print(1, vbCrLf)
            End If
            Print(2, line_num(x) & temp(x) & vbCrLf)

        Next
    End Sub

    ''' <summary>
    ''' Applies the pairs in order, each to the result of the one before, the same way modify_line
    ''' does, but with no log or marker.
    ''' </summary>
    Private Function find_replace(ByVal s As String, ByVal kw As Array) As String
        ' return string constructed of keywords/replacment word pair passed in array
        For x = 0 To kw.Length - 1 Step 2
            s = s.Replace(kw(x), kw(x + 1))
        Next
        Return s
    End Function

    Private Sub program_abort()
        Console.WriteLine("Program terminated. Press ENTER key to exit.")
        Console.ReadLine()
        End

    End Sub

    ''' <summary>
    ''' ext "*.p1v" gives ext_ ".p1v", so "c:\p1_fpga\demo.p1v" is listed as "demo". The extension
    ''' text is removed wherever it appears in the path.
    ''' </summary>
    Private Sub available_files(ByVal ext As String)
        Dim ext_ As String = Mid(ext, 2, 10)
        Dim temp As String
        For Each foundFile As String In My.Computer.FileSystem.GetFiles(
            sourcepath, FileIO.SearchOption.SearchTopLevelOnly, New String() {ext})
            temp = foundFile.Replace(ext_, "")
            temp = strip_filename(temp)
            Console.WriteLine("  " & temp)
        Next foundFile
    End Sub


    ''' <summary>
    ''' Returns the text after the last backslash, up to 50 characters, or the whole string when it
    ''' has no backslash; "c:\p1_fpga\test\boot.hex" gives "boot.hex".
    ''' </summary>
    Private Function strip_filename(ByVal s As String) As String
        ' utility function to extract filename from path
        For x = s.Length To 1 Step -1
            If Mid(s, x, 1) = "\" Then Return Mid(s, x + 1, 50)
        Next
        Return s
    End Function

    ''' <summary>
    ''' Reports every missing file, not just the first, before it returns False.
    ''' </summary>
    Private Function filecheck(ByVal s() As String) As Boolean
        ' look for required .v/.tdf/etc files. Rennturn false if any missing
        Dim result As Boolean = True
        For x = 0 To s.Length - 1
            If Not My.Computer.FileSystem.FileExists(s(x)) Then
                Console.WriteLine("Missing " & Chr(34) & s(x) & Chr(34) & " in " & sourcepath)
                result = False
            End If
        Next x
        Return result
    End Function


End Module
