''' <summary>
''' Keeps the selected processor as module-wide state and maps it to a table of flash regions, one
''' inclusive start and end address per row; call SetProcessorType before reading GetFlashRegions.
''' </summary>
Module FlashDef

    Public Enum ProcessorName
        ST10F276
        STM32F4xx
    End Enum

    ''' <summary>
    ''' Starts as ST10F276, the enum's zero value, so reads made before any set return the ST10F276
    ''' table.
    ''' </summary>
    Private processorType As ProcessorName
    Public Property SetProcessorType() As ProcessorName
        Get
            Return processorType
        End Get
        Set(ByVal value As ProcessorName)
            processorType = value
        End Set
    End Property

    ''' <summary>
    ''' The 17 rows skip from &amp;H7FFF to &amp;H18000; the first row, 0 to &amp;H1FFF, covers 8
    ''' KB.
    ''' </summary>
    Private ST10F276FMR(,) As UInteger = {{0, &H1FFF}, {&H2000, &H3FFF}, {&H4000, &H5FFF}, {&H6000, &H7FFF}, _
                                          {&H18000, &H1FFFF}, {&H20000, &H2FFFF}, {&H30000, &H3FFFF}, {&H40000, &H4FFFF}, _
                                          {&H50000, &H5FFFF}, {&H60000, &H6FFFF}, {&H70000, &H7FFFF}, {&H80000, &H8FFFF}, _
                                          {&H90000, &H9FFFF}, {&HA0000, &HAFFFF}, {&HB0000, &HBFFFF}, {&HC0000, &HCFFFF}, _
                                          {&HD0000, &HDFFFF}}

    ''' <summary>
    ''' For example, the 12 rows include {&amp;H802_0000, &amp;H803_FFFF}, which spans &amp;H20000
    ''' bytes (128 KB).
    ''' </summary>
    Private STM32F4xxFMR(,) As UInteger = {{&H800_0000, &H800_3FFF}, {&H800_4000, &H800_7FFF}, {&H800_8000, &H800_BFFF}, {&H800_C000, &H800_FFFF}, _
                                           {&H801_0000, &H801_FFFF}, {&H802_0000, &H803_FFFF}, {&H804_0000, &H805_FFFF}, {&H806_0000, &H807_FFFF}, _
                                           {&H808_0000, &H809_FFFF}, {&H80A_0000, &H80B_FFFF}, {&H80C_0000, &H80D_FFFF}, {&H80E_0000, &H80F_FFFF}}

    Public ReadOnly Property GetFlashRegions() As Array
        Get
            ' Any type other than ST10F276 falls through to the STM32F4xx table.
            If processorType = ProcessorName.ST10F276 Then
                Return ST10F276FMR
            Else
                Return STM32F4xxFMR
            End If
        End Get
    End Property

End Module
