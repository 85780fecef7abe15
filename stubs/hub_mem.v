// line 1 stand-in for the design's hub_mem.v template: each line holds its number and the words the builders edit
line 2
line 3
line 4
line 5
line 6
line 7
line 8
line 9
line 10
line 11
line 12
line 13
line 14
line 15
line 16
line 17
line 18
line 19
line 20
line 21
line 22
line 23
line 24
line 25
line 26
line 27
line 28
line 29
line 30
line 31
line 32
line 33
line 34
line 35
line 36
line 37
line 38 8192 $7FFF
line 39 8192 $7FFF
line 40 8191
line 41 8191
line 42 8191
line 43 8191
line 44 8191
line 45
line 46
line 47
line 48
line 49
line 50 !a[13] a[12:
line 51 !a[13] a[12:
line 52 !a[13] a[12:
line 53 !a[13] a[12:
line 54 !a[13] a[12:
line 55 !a[13] a[12:
line 56 !a[13] a[12:
line 57 !a[13] a[12:
line 58 !a[13] a[12:
line 59 !a[13] a[12:
line 60 !a[13] a[12:
line 61 !a[13] a[12:
line 62 !a[13] a[12:
line 63 !a[13] a[12:
line 64 !a[13] a[12:
line 65 !a[13] a[12:
line 66 !a[13] a[12:
line 67 !a[13] a[12:
line 68 !a[13] a[12:
line 69 !a[13] a[12:
line 70 !a[13] a[12:
line 71 !a[13] a[12:
line 72 !a[13] a[12:
line 73 !a[13] a[12:
line 74 !a[13] a[12:
line 75 !a[13] a[12:
line 76 !a[13] a[12:
line 77 !a[13] a[12:
line 78 !a[13] a[12:
line 79 !a[13] a[12:
line 80 !a[13] a[12:
line 81 !a[13] a[12:
line 82 !a[13] a[12:
line 83 !a[13] a[12:
line 84 char rom
line 85 char rom
line 86 char rom
line 87 char rom
line 88 char rom
line 89 char rom
line 90 char rom
line 91 char rom
line 92 char rom
line 93
line 94
line 95
line 96 hub_rom_high.hex 4095
line 97
line 98
line 99
line 100
line 101 a[13:12] == 2'b11
line 102
line 103
line 104
line 105
line 106
line 107 mem[1
line 108
line 109
line 110
line 111 a[13:12
line 112
line 113 !mem[1]
line 114 char rom
line 115
