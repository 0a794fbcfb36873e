''' <summary>
''' Holds one fixed table of address ranges, each row an inclusive start and end, and exposes it
''' through a read-only property. No code here searches the table, but the rows are sorted ascending
''' and never overlap, so a caller can find the range holding an address by scanning rows until
''' start &lt;= address &lt;= end.
''' </summary>
Module FlashDef
    ''' <summary>
    ''' 88 rows by 2 columns: column 0 is the first address and column 1 the last address, both
    ''' inclusive, so a row's size is end - start + 1. The first 24 rows tile 0x08000000 to
    ''' 0x081FFFFF contiguously. They run as two identical runs of 4 x 0x4000, 1 x 0x10000 and 7 x
    ''' 0x20000 bytes; for example 0x08010000 to 0x0801FFFF gives 0x10000. The last 64 rows tile
    ''' 0x68010100 to 0x690100FF in contiguous 0x40000-byte steps. The gap between the two blocks
    ''' belongs to no row, so an address there matches nothing.
    ''' </summary>
    Public STM32F42xFMR(,) As UInt32 =
                {
                {&H8000000UI, &H8003FFFUI},
                {&H8004000UI, &H8007FFFUI},
                {&H8008000UI, &H800BFFFUI},
                {&H800C000UI, &H800FFFFUI},
                {&H8010000UI, &H801FFFFUI},
                {&H8020000UI, &H803FFFFUI},
                {&H8040000UI, &H805FFFFUI},
                {&H8060000UI, &H807FFFFUI},
                {&H8080000UI, &H809FFFFUI},
                {&H80A0000UI, &H80BFFFFUI},
                {&H80C0000UI, &H80DFFFFUI},
                {&H80E0000UI, &H80FFFFFUI},
                {&H8100000UI, &H8103FFFUI},
                {&H8104000UI, &H8107FFFUI},
                {&H8108000UI, &H810BFFFUI},
                {&H810C000UI, &H810FFFFUI},
                {&H8110000UI, &H811FFFFUI},
                {&H8120000UI, &H813FFFFUI},
                {&H8140000UI, &H815FFFFUI},
                {&H8160000UI, &H817FFFFUI},
                {&H8180000UI, &H819FFFFUI},
                {&H81A0000UI, &H81BFFFFUI},
                {&H81C0000UI, &H81DFFFFUI},
                {&H81E0000UI, &H81FFFFFUI},
                {&H68010100UI, &H680500FFUI},
                {&H68050100UI, &H680900FFUI},
                {&H68090100UI, &H680D00FFUI},
                {&H680D0100UI, &H681100FFUI},
                {&H68110100UI, &H681500FFUI},
                {&H68150100UI, &H681900FFUI},
                {&H68190100UI, &H681D00FFUI},
                {&H681D0100UI, &H682100FFUI},
                {&H68210100UI, &H682500FFUI},
                {&H68250100UI, &H682900FFUI},
                {&H68290100UI, &H682D00FFUI},
                {&H682D0100UI, &H683100FFUI},
                {&H68310100UI, &H683500FFUI},
                {&H68350100UI, &H683900FFUI},
                {&H68390100UI, &H683D00FFUI},
                {&H683D0100UI, &H684100FFUI},
                {&H68410100UI, &H684500FFUI},
                {&H68450100UI, &H684900FFUI},
                {&H68490100UI, &H684D00FFUI},
                {&H684D0100UI, &H685100FFUI},
                {&H68510100UI, &H685500FFUI},
                {&H68550100UI, &H685900FFUI},
                {&H68590100UI, &H685D00FFUI},
                {&H685D0100UI, &H686100FFUI},
                {&H68610100UI, &H686500FFUI},
                {&H68650100UI, &H686900FFUI},
                {&H68690100UI, &H686D00FFUI},
                {&H686D0100UI, &H687100FFUI},
                {&H68710100UI, &H687500FFUI},
                {&H68750100UI, &H687900FFUI},
                {&H68790100UI, &H687D00FFUI},
                {&H687D0100UI, &H688100FFUI},
                {&H68810100UI, &H688500FFUI},
                {&H68850100UI, &H688900FFUI},
                {&H68890100UI, &H688D00FFUI},
                {&H688D0100UI, &H689100FFUI},
                {&H68910100UI, &H689500FFUI},
                {&H68950100UI, &H689900FFUI},
                {&H68990100UI, &H689D00FFUI},
                {&H689D0100UI, &H68A100FFUI},
                {&H68A10100UI, &H68A500FFUI},
                {&H68A50100UI, &H68A900FFUI},
                {&H68A90100UI, &H68AD00FFUI},
                {&H68AD0100UI, &H68B100FFUI},
                {&H68B10100UI, &H68B500FFUI},
                {&H68B50100UI, &H68B900FFUI},
                {&H68B90100UI, &H68BD00FFUI},
                {&H68BD0100UI, &H68C100FFUI},
                {&H68C10100UI, &H68C500FFUI},
                {&H68C50100UI, &H68C900FFUI},
                {&H68C90100UI, &H68CD00FFUI},
                {&H68CD0100UI, &H68D100FFUI},
                {&H68D10100UI, &H68D500FFUI},
                {&H68D50100UI, &H68D900FFUI},
                {&H68D90100UI, &H68DD00FFUI},
                {&H68DD0100UI, &H68E100FFUI},
                {&H68E10100UI, &H68E500FFUI},
                {&H68E50100UI, &H68E900FFUI},
                {&H68E90100UI, &H68ED00FFUI},
                {&H68ED0100UI, &H68F100FFUI},
                {&H68F10100UI, &H68F500FFUI},
                {&H68F50100UI, &H68F900FFUI},
                {&H68F90100UI, &H68FD00FFUI},
                {&H68FD0100UI, &H690100FFUI}
                }

    ''' <summary>The flash map LoadHexFile flags regions in: this program's STM32F42x sectors.</summary>
    Public ReadOnly Property GetFlashRegions() As Array
        Get
            ' Returns the module's own array object, not a copy, typed as Array. Callers must use
            ' GetLength(0) and GetValue(i, 0) or cast back to UInt32(,), and any write through the
            ' result changes the table for every other user.
            Return STM32F42xFMR
        End Get
    End Property
End Module
