''' <summary>
''' Runs the program as a user does: in a fresh all-lowercase folder laid out from stubs/, under
''' mono with MONO_IOMAP=all, src and dest given as arguments, commands on standard input ending
''' with bye. Each test then checks what the program printed and the files it wrote. The last line
''' printed is "N passed, N failed".
''' </summary>
Module Tests
    ''' <summary>
    ''' Main counts results here. Each test adds one to exactly one of the two counters.
    ''' </summary>
    Dim passed, failed As Integer
    ''' <summary>
    ''' This is the folder holding the test assembly. p1vtoolbox.exe is expected to sit beside it.
    ''' </summary>
    Dim bin As String = AppDomain.CurrentDomain.BaseDirectory
    ''' <summary>
    ''' The stubs folder is found by climbing four folders up from the binary folder. Only its
    ''' top-level files are copied by layout.
    ''' </summary>
    Dim stubs As String = Path.GetFullPath(Path.Combine(bin, "../../../../stubs"))
    Dim root As String = "/tmp/p1v_tests/"

    ''' <summary>
    ''' Runs the tests in list order. A test passes if it returns and fails if it throws; the
    ''' exception message is printed after FAIL. It returns exit code 1 when any test failed, so a
    ''' calling script can detect failure without reading the output.
    ''' </summary>
    Function Main() As Integer
        Dim tests() As Action = {
            AddressOf start_shows_title_and_runs_arguments, AddressOf start_names_every_missing_file,
            AddressOf help_unknown_command_and_bye, AddressOf settings_print_only_what_changed,
            AddressOf config_check_limits, AddressOf projects_save_replay_and_list,
            AddressOf rom_image_commands, AddressOf makerom_reads_back_the_same_bytes,
            AddressOf build_edits_the_templates, AddressOf build_offers_to_save_a_modified_rom,
            AddressOf builders_follow_portb_video_and_counters, AddressOf paths_are_set_shown_and_used}
        For Each t In tests
            Try
                t()
                passed += 1
                Console.WriteLine("ok   " & t.Method.Name)
            Catch ex As Exception
                failed += 1
                Console.WriteLine("FAIL " & t.Method.Name & ": " & ex.Message)
            End Try
        Next
        Console.WriteLine(passed & " passed, " & failed & " failed")
        Return If(failed = 0, 0, 1)
    End Function

    ' Lays out root & name from stubs/, less the files named in missing, with its test/ subfolder.
    Function layout(ByVal name As String, ByVal ParamArray missing() As String) As String
        ' The old folder is deleted first so that outputs in test/ from an earlier run cannot
        ' satisfy this run's checks.
        Dim dir As String = root & name
        If Directory.Exists(dir) Then Directory.Delete(dir, True)
        Directory.CreateDirectory(dir & "/test")
        For Each f In Directory.GetFiles(stubs)
            ' Names in missing are compared with whole file names using exact, case-sensitive
            ' equality.
            If Array.IndexOf(missing, Path.GetFileName(f)) < 0 Then File.Copy(f, dir & "/" & Path.GetFileName(f))
        Next
        Return dir
    End Function

    ' Starts the program in dir with "src dir" "dest dir/test", types the commands and returns
    ' what it printed. Split on ">" the output gives the start, then one reply per prompt.
    Function run(ByVal dir As String, ByVal ParamArray commands() As String) As String
        ' The command line is quoted by hand so that "src <dir>" and "dest <dir>/test" each reach
        ' the program as one argument holding both the keyword and the path.
        Dim si As New ProcessStartInfo("mono", """" & bin & "p1vtoolbox.exe"" ""src " & dir & """ ""dest " & dir & "/test""")
        si.WorkingDirectory = dir
        si.UseShellExecute = False
        si.RedirectStandardInput = True
        si.RedirectStandardOutput = True
        si.EnvironmentVariables("MONO_IOMAP") = "all"
        Using p As Process = Process.Start(si)
            ' Reading starts before any input is written, so the child cannot block on a full
            ' output pipe while this side is still writing.
            Dim output = p.StandardOutput.ReadToEndAsync()
            ' The trailing LF completes the last command. With no commands, the program receives a
            ' single empty line and then end of input.
            p.StandardInput.Write(String.Join(vbLf, commands) & vbLf)
            p.StandardInput.Close()
            ' After 30 seconds the process is killed and this test fails, so the remaining tests
            ' still run.
            If Not p.WaitForExit(30000) Then
                p.Kill()
                Throw New Exception("the program did not end")
            End If
            Return output.Result
        End Using
    End Function

    ''' <summary>
    ''' Stops at the first missing part. The first 2000 characters of text go into the message that
    ''' Main prints.
    ''' </summary>
    Sub has(ByVal text As String, ByVal ParamArray parts() As String)
        For Each s In parts
            If Not text.Contains(s) Then Throw New Exception("no """ & s & """ in:" & vbLf & Left(text, 2000))
        Next
    End Sub

    Sub lacks(ByVal text As String, ByVal ParamArray parts() As String)
        For Each s In parts
            If text.Contains(s) Then Throw New Exception("""" & s & """ in:" & vbLf & Left(text, 2000))
        Next
    End Sub

    ''' <summary>
    ''' r(0) is everything before the first "&gt;", which is the start banner. With only bye typed,
    ''' one prompt splits the output into exactly two pieces. Any "&gt;" printed inside a reply
    ''' would shift every index used by these tests.
    ''' </summary>
    Sub start_shows_title_and_runs_arguments()
        Dim dir = layout("start")
        Dim r = run(dir, "bye").Split(">"c)
        has(r(0), "P1V Toolbox", "Source path : " & dir, "Destination : " & dir & "/test")
        If r.Length <> 2 Then Throw New Exception("expected one prompt, got " & (r.Length - 1))
    End Sub

    Sub start_names_every_missing_file()
        ' No commands are given. The test checks that each missing file is named, that a file
        ' still present is not named, and that the banner never appears.
        Dim r = run(layout("missing", "cog.v", "tim.inc"))
        has(r, "Missing ""cog.v""", "Missing ""tim.inc""")
        lacks(r, "Missing ""dig.v""", "P1V Toolbox")
    End Sub

    Sub help_unknown_command_and_bye()
        ' r(1) to r(4) are the replies to ?, cls, frobnicate and bye. Five pieces mean that "cogs
        ' 3", typed after bye, never got a prompt.
        Dim r = run(layout("help"), "?", "cls", "frobnicate", "bye", "cogs 3").Split(">"c)
        has(r(1), "makerom  Make .hex high tom file", "files    List saved projects")
        has(r(3), "??? Unknown command  ???")
        If r.Length <> 5 Then Throw New Exception("bye did not end the program")
    End Sub

    Sub settings_print_only_what_changed()
        ' Replies map in order: r(1) target through r(7) rom. r(8) is "=", which prints the whole
        ' configuration. r(9) is "mul 43" and r(10) is "mul x".
        Dim r = run(layout("settings"), "target de2", "cogs 4", "mul 20", "video off", "leds maybe", "romsize 4", "rom myrom", "=", "mul 43", "mul x", "bye").Split(">"c)
        has(r(1), "Target : Terasic DE2-115", "Configuration device : EPCQ64")
        ' The reply is compared exactly after trimming, so the cogs command may print nothing but
        ' this one line.
        If r(2).Trim() <> "Cogs = 4" Then Throw New Exception("cogs 4 printed:" & vbLf & r(2))
        has(r(3), "PLL multipler = 20", "Clock frequency = 200 MHz (100 MHz)")
        has(r(4), "Video is disabled", "Character rom is disabled")
        has(r(5), "Unknown switch value", "Invert Cog LEDS is ???")
        has(r(6), "High ROM size = 4k ($F000 to $FFFF)")
        has(r(7), "Custom High_ROM filename : myrom.hex")
        has(r(8), "Target : Terasic DE2-115", "Cogs = 4", "Counters = 2", "Hub ram 32k", "PortB (64 I/O) is disabled", "PLL divider = 5", "Clock frequency = 200 MHz")
        ' The frequency tracks ten times the multiplier: 20 gives 200 MHz and 43 gives 430 MHz.
        has(r(9), "PLL multipler = 43", "Clock frequency = 430 MHz")
        ' A non-numeric multiplier is read as 0.
        has(r(10), "PLL multipler = 0")
    End Sub

    Sub config_check_limits()
        ' A y/n answer such as "n" prints no new ">". So r(9) holds both the build and its answer,
        ' and the reply to "video off" (r(7)) goes unchecked.
        Dim r = run(layout("limits"), "cogs 0", "cogs 9", "ctr 4", "hub 40", "hub 48", "hub 60", "video off", "ctr 6", "build", "n", "bye").Split(">"c)
        ' Out-of-range counts are clamped to the nearest limit: 0 becomes 1 and 9 becomes 8.
        has(r(1), "Minimum is 1 cog", "Cogs = 1")
        has(r(2), "Maximum is 8 cogs", "Cogs = 8")
        ' ctr 4 is refused while video is still on. After video off, ctr 6 is clamped to 4 in
        ' r(8).
        has(r(3), "Maximum of 2 counters per cog with Video enabled")
        has(r(4), "Invalid hub ram size")
        has(r(5), "Hub ram 48k", "Character rom is disabled")
        lacks(r(5), "High ROM size")
        has(r(6), "Hub ram 60k", "High ROM size = 4k ($F000 to $FFFF)", "reduced to 4K to fit hub ram")
        has(r(8), "Maximum of 4 counters allowed per cog", "Counters = 4")
        has(r(9), "ROM modified.")
    End Sub

    Sub projects_save_replay_and_list()
        Dim dir = layout("projects")
        ' The overwrite answer "n" shares r(7)'s prompt, so r(8) is the files listing. Refusing
        ' the overwrite keeps "mul 20" in demo.p1v.
        Dim r = run(dir, "new demo", "mul 20", "text c100 abc", "makerom myrom 16", "save demo", "mul 24", "save demo", "n", "files", "bye").Split(">"c)
        has(r(1), "unscrambled.hex .. @$C000 96 bytes .. Ok", "Project name : demo", "PLL multipler = 16")
        has(r(5), "demo.p1v saved")
        has(r(7), "already exists. Overwrite")
        has(r(8), "Projects : " & dir, "demo")
        ' The expected loadhex path mixes "/" and "\" exactly as the program writes it.
        has(File.ReadAllText(dir & "/demo.p1v"), "mul 20", "loadhex " & dir & "/test\myrom.hex C000")
        ' Typing the project name replays the saved commands. Both the multiplier and the bytes
        ' written by text come back through the saved makerom image.
        r = run(dir, "demo", "dump c100 c10f", "bye").Split(">"c)
        has(r(1), "PLL multipler = 20")
        lacks(r(1), "Failed")
        has(r(2), "C100: 61 62 63 00")
    End Sub

    Sub rom_image_commands()
        Dim dir = layout("rom")
        ' The file holds 24 "h" bytes followed by the data. The loadbin is given the name without
        ' an extension.
        File.WriteAllBytes(dir & "/prog.binary", Text.Encoding.ASCII.GetBytes(StrDup(24, "h") & "BIN!DATA"))
        Dim r = run(dir, "loadhex " & dir & "/hub_rom_low e000", "dump e000 e00f", "loadbin " & dir & "/prog f000", "spin",
                    "zspin", "text c100 hello world", "text f800 boot", "zboot", "runner", "dump f123", "zall", "dump", "dump c000 zz", "runner", "bye").Split(">"c)
        has(r(2), "E000: 53 74 61 6E 64 2D 69 6E 20 6C 6F 77 20 52 4F 4D Stand-in low ROM")
        ' The data appears at F000, so the first 24 bytes of the file are not loaded there.
        has(r(4), "F000: 42 49 4E 21 44 41 54 41 00", "BIN!DATA")
        has(r(5), "F000: 42 49 4E 21 00 00 00 00 00")
        has(r(6), "C100: 68 65 6C 6C 6F 20 77 6F 72 6C 64 00", "hello world")
        has(r(7), "F800: 62 6F 6F 74")
        ' After zboot, the dump is checked to run through FE70 and to stop before FE80.
        has(r(8), "F800: 00 00 00 00 00", "FE70:")
        lacks(r(8), "FE80:")
        has(r(9), "FF80:", "FFF0:")
        lacks(r(9), "FF70:")
        ' "dump f123" rounds the start down to F120 and shows 16 lines: F120 to F210, which is 256
        ' bytes.
        has(r(10), "F120:", "F210:")
        lacks(r(10), "F110:", "F220:")
        ' A bare dump after zall covers C000 through FFF0.
        has(r(12), "C000: 00", "C100: 00 00 00", "FFF0: 00")
        has(r(14), "FF80:")
    End Sub

    Sub makerom_reads_back_the_same_bytes()
        Dim dir = layout("makerom")
        ' Replies: r(4) to r(6) are the three makerom commands, r(8) is loadhex, r(9) and r(10)
        ' are the dumps, and r(12) is makerom into the missing dest.
        Dim r = run(dir, "ver 7", "zall", "text c000 rom", "makerom myrom 16", "makerom small 4", "makerom myrom", "zall",
                    "loadhex " & dir & "/test/myrom", "dump c000 c00f", "dump fff0 ffff", "dest " & dir & "/none", "makerom bad 16", "bye").Split(">"c)
        has(r(4), "Propeller Version updated", dir & "/test\myrom.hex saved in 16384 bytes.")
        has(r(5), "saved in 4096 bytes.")
        has(r(6), "Expecting FILENAME ROMSIZE")
        has(r(8), "@$C000 16384 bytes .. Ok")
        has(r(9), "C000: 72 6F 6D 00")
        ' The last byte read back equals the value given to ver 7.
        has(r(10), "FFF0: 00 00 00 00 00 00 00 00 00 00 00 00 00 00 00 07")
        lacks(r(12), "High_ROM filename")
        Dim lines = File.ReadAllLines(dir & "/test/myrom.hex")
        ' 16384 bytes at 32 bytes per record gives 512 data records plus the end-of-file record,
        ' 513 lines in all. 4096 bytes gives 128 + 1 = 129.
        If lines.Length <> 513 OrElse lines(512) <> ":00000001FF" OrElse File.ReadAllLines(dir & "/test/small.hex").Length <> 129 Then
            Throw New Exception("wrong record count")
        End If
    End Sub

    Sub build_edits_the_templates()
        Dim dir = layout("build")
        Dim r = run(dir, "cogs 4", "mul 20", "div 4", "top mytop", "leds on", "hub 48", "build", "bye")
        has(r, "Build complete.")
        Dim t = dir & "/test/"
        For Each f In {"tim.tdf", "tim.inc", "cog_alu.v", "cog_ram.v", "cog_vid.v", "unscrambled.hex", "hub_rom_low.hex"}
            ' Each listed file must contain its source text unchanged.
            has(File.ReadAllText(t & f), File.ReadAllText(dir & "/" & f))
        Next
        ' Edited lines carry the "<=-" marker. The top file takes the name given by "top mytop".
        has(File.ReadAllText(t & "mytop.tdf"), "line 67 io pin_in pin[] pin_out pin_dir" & vbCrLf & "line 68", "-- Cogs = 4", "line 9 subdesign mytop  -- <=- ", "multiply_by 20  -- <=- Clock speed", "divide_by 4  -- <=- Clock speed", "line 71 !core leds  -- <=- Invert cog leds")
        has(File.ReadAllText(t & "dig.v"), "4 cogs  // <=- cogs", "<=- PortB" & vbCrLf & "line 40")
        has(File.ReadAllText(t & "cog.v"), "line 153 counters" & vbCrLf & "line 154 video", "line 399 video" & vbCrLf & "line 400", "assign  pin_out = (outa | ctra_pin_out | ctrb_pin_out | vid_pin_out) & dira;")
        has(File.ReadAllText(t & "cog_ctr.v"), "line 114 pll ~|  // <=- ~& changed to ~| (pll bug fix)")
        ' Hub 48 gives 48 × 1024 / 4 = 12288 32-bit words. The top byte address is $BFFF and the
        ' last index is 12287.
        has(File.ReadAllText(t & "hub_mem.v"), "line 38 12288 $BFFF", "line 40 12287", "wire rom = &a[13:12];", "// line 84 char rom", "// 4096 x 32 rom", "(48k)" & vbCrLf & "line 45", "line 96 unscrambled.hex 4095")
        has(File.ReadAllText(t & "hub.v"), "// line 140 ramq", "wire [31:0] ramq    = mem_q;")
        ' These strings would appear only if an edited line were written twice.
        lacks(File.ReadAllText(t & "hub.v") & File.ReadAllText(t & "cog.v"), "unscarable" & vbCrLf & "line 148", "line 530" & vbCrLf & "line 530")
        has(File.ReadAllText(t & "change_log.txt"), "File : mytop.tdf", "File : hub.v")
        ' The build also writes a numbered listing of cog.v into the source folder.
        has(File.ReadAllText(dir & "/_cog.txt"), " 527 |line 527 pin_out")
    End Sub

    Sub build_offers_to_save_a_modified_rom()
        Dim dir = layout("buildrom")
        ' Replies: r(3) is build answered n, r(4) is build answered y, and r(7) is the dump after
        ' the saved image is reloaded.
        Dim r = run(dir, "new demo", "text c100 abc", "build", "n", "build", "y", "zall", "loadhex " & dir & "/test/unscrambled", "dump c100 c10f", "bye").Split(">"c)
        has(r(3), "ROM modified. Save as """ & dir & "/test\unscrambled.hex""", "Build terminated.")
        lacks(r(3), "build OK")
        has(r(4), "unscrambled.hex saved in 16384 bytes.", "Build complete.")
        has(r(7), "C100: 61 62 63 00")
        dir = layout("buildfail")
        ' A folder sitting on the image's file name makes the save fail, and the build must then
        ' not complete.
        Directory.CreateDirectory(dir & "/test/unscrambled.hex")
        lacks(run(dir, "text c100 abc", "build", "y", "bye"), "Build complete.")
    End Sub

    Sub builders_follow_portb_video_and_counters()
        Dim dir = layout("builders")
        Dim t = dir & "/test/"
        has(run(dir, "portb on", "video off", "ctr 4", "build", "bye"), "Build complete.")
        ' With these settings, hub_rom_low.hex must not be written to test/.
        lacks(String.Join(",", Directory.GetFiles(t)), "hub_rom_low.hex")
        has(File.ReadAllText(t & "top.tdf"), "line 15 iob[31..0]  -- <=- PortB", "line 35 pinb[31..0]", "line 61 iob pin_inb pinb[] pin_outb pin_dirb")
        has(File.ReadAllText(t & "dig.v"), "line 113 pin_in pin_out outx dirx pin_dir ,  // <=- PortB")
        has(File.ReadAllText(t & "cog_ctr.v"), "<=- PortB" & vbCrLf & "line 74" & vbCrLf, "assign pin_outb")
        Dim cog = File.ReadAllText(t & "cog.v")
        has(cog, "line 188 pin_in pin_out pin_dir,  // <=- comma added", "// line 154 video  // <=- ", "video setctrc h0", "video setphsd",
            "line 362 ctrd phsd", "assign  pin_out = (outa | ctra_pin_out | ctrb_pin_out | ctrc_pin_out | ctrd_pin_out) & dira;",
            "assign  pin_outb = (outb | ctra_pin_outb | ctrb_pin_outb | ctrc_pin_outb | ctrd_pin_outb) & dirb;")
        ' Each run is a new process in the same folder. Its build overwrites the outputs checked
        ' by the previous run.
        has(run(dir, "video off", "ctr 3", "build", "bye"), "Build complete.")
        has(File.ReadAllText(t & "cog.v"), "video setctrc h0")
        lacks(File.ReadAllText(t & "cog.v"), "setctrd")
        has(run(dir, "ctr 0", "build", "bye"), "Build complete.")
        ' With zero counters, every counter term drops out of the pin_out expression.
        has(File.ReadAllText(t & "cog.v"), "// line 153 counters  // <=- ", "// line 346 ctra", "// line 362 ctrb phsb", "assign  pin_out = (outa | vid_pin_out) & dira;")
    End Sub

    Sub paths_are_set_shown_and_used()
        Dim dir = layout("paths")
        Dim other = layout("otherpaths")
        ' Replies: r(1) to r(4) are src, dest, path and build. r(8) is the replay of p8, whose
        ' saved "cogs 3" must override the "cogs 5" typed just before.
        Dim r = run(dir, "src " & other, "dest " & other & "/out", "path", "build", "cogs 3", "save p8", "cogs 5", "p8", "bye").Split(">"c)
        has(r(1), "Source path : " & other)
        has(r(2), "Destination : " & other & "/out")
        has(r(3), "Source path : " & other, "Destinarion path : " & other & "/out")
        has(r(4), other & "/out created", "Build complete.")
        ' Listing files go to the new source path and built files go to the new destination.
        ' Nothing may land in the launch folder.
        If Not File.Exists(other & "/_top.txt") OrElse Not File.Exists(other & "/out/dig.v") OrElse File.Exists(dir & "/_top.txt") Then
            Throw New Exception("build did not use the paths")
        End If
        If Not File.Exists(other & "/p8.p1v") OrElse File.Exists(dir & "/p8.p1v") Then Throw New Exception("save did not use the source path")
        has(r(8), "Cogs = 3")
        lacks(r(8), "Could not find", "Unknown command")
    End Sub
End Module
