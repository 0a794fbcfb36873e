''' <summary>
''' Hex File info class that holds the data parsed from an Intel Hex file
''' for programming and the Antenna Flash memory
''' </summary>
''' <remarks></remarks>
Public Class HexFileInfoClass
    Private Const MAX_NUM_FLASH_REGIONS As Integer = 300
    ''' <summary>
    ''' holds the current Software version header found in the hexfile being parsed
    ''' </summary>
    ''' <remarks>If no version header is found the property will be null</remarks>
    Public softwareVersion As String

    Public globalProgram As Boolean
    '
    ' the structure to hold the memory information
    '
    Structure FlashMemoryInfo
        Public regions(,) As Integer
        Public numOfRegions As Integer
        Public banksToErase() As Byte
    End Structure


    Structure ProgramLineData

        <CLSCompliant(False)> Public address As UInt32
        <CLSCompliant(False)> Public length As UInt32
        Public data() As Byte

    End Structure
    '
    ' the member variables
    '

    Private FlashData As FlashMemoryInfo ' The structure to hold the flash information
    ''' <summary>
    ''' Created at declaration so the Clear in Reset, called from the constructor, has a list.
    ''' </summary>
    Private dataToProgram As List(Of ProgramLineData) = New List(Of ProgramLineData)
    Private useBLCommand As Boolean

    <CLSCompliant(False)> Public dataChecksum As ULong
    Public totalByteCount As Integer

    Public configStringToDataTable As Hashtable

    ''' <summary>
    ''' Get returns a copy of the structure, so assign it back to change numOfRegions; the
    ''' regions array itself is shared.
    ''' </summary>
    Public Property Flash() As FlashMemoryInfo
        Get
            Return FlashData
        End Get
        Set(ByVal value As FlashMemoryInfo)
            FlashData = value
        End Set
    End Property

    Public Property SendBLCommand() As Boolean
        Get
            Return useBLCommand
        End Get
        Set(ByVal value As Boolean)
            useBLCommand = value
        End Set
    End Property

    ''' <summary>
    ''' Get hands out the live list, and Reset clears whichever list was last set here.
    ''' </summary>
    Public Property ProgrammingData() As List(Of ProgramLineData)

        Get
            Return dataToProgram
        End Get

        Set(ByVal value As List(Of ProgramLineData))
            dataToProgram = value
        End Set


    End Property

    Public Sub New()
        Reset()
    End Sub

    Public Sub Reset()
        ' ReDim bounds are inclusive, so this makes 301 rows (index 0 to 300) of two columns
        ' each.
        ReDim FlashData.regions(MAX_NUM_FLASH_REGIONS, 1)
        ' This bound must match the ReDim above; a larger one throws IndexOutOfRangeException.
        For i As Integer = 0 To MAX_NUM_FLASH_REGIONS
            FlashData.regions(i, 0) = 0
            FlashData.regions(i, 1) = 0
        Next
        FlashData.numOfRegions = 0
        dataToProgram.Clear()
        useBLCommand = False
        totalByteCount = 0
        softwareVersion = Nothing
        globalProgram = False
    End Sub

End Class
