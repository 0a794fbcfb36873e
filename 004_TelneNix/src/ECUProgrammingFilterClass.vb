''' <summary>
''' Decides whether an ECU partner matches a programming target described by string fields.
''' CheckCompatibility walks the fields in a fixed order and compares each non-empty one with a
''' value the Network helpers derive from the partner's name, or with the partner's part and serial
''' numbers. The first mismatch makes the result False, and every later check is skipped.
''' </summary>
Public Class ECUProgrammingFilterClass
	''' <summary>
	''' Each field acts as a filter; an empty string or Nothing matches any partner.
	''' </summary>
	Public mTargetInfo As TargetInformationStruct

	Public Sub New(ByVal lTgtInfo As TargetInformationStruct)
		Me.mTargetInfo = lTgtInfo
	End Sub

	''' <summary>
	''' Starts from True, so a target with all fields empty accepts any partner. A numeric field
	''' whose text is not numeric is skipped rather than failing the match, so "abc" in devClass
	''' compares nothing.
	''' </summary>
	Public Function CheckCompatibility(ByRef lECUPartner As ECUPartner) As Boolean
           Dim returnCode As Boolean = True

           If Me.mTargetInfo.devClass <> "" Then
               If IsNumeric(Me.mTargetInfo.devClass) Then
                   ' CInt rounds fractional text, so "3.6" compares as 4, and text beyond the
                   ' Integer range passes IsNumeric but makes CInt throw.
                   Dim devClass As Integer = CInt(Me.mTargetInfo.devClass)

                   'Compare
                   If devClass <> Network.jGetVehSyst(lECUPartner.name) Then returnCode = False
               End If
           End If

           If returnCode = True AndAlso Me.mTargetInfo.devClassInst <> "" Then
               If IsNumeric(Me.mTargetInfo.devClassInst) Then
                   Dim devClassInst As Integer = CInt(Me.mTargetInfo.devClassInst)

                   'Compare
                   If devClassInst <> Network.jGetVehSystInst(lECUPartner.name) Then returnCode = False
               End If
           End If

           If returnCode = True AndAlso Me.mTargetInfo.ecuInst <> "" Then
               If IsNumeric(Me.mTargetInfo.ecuInst) Then
                   Dim ecuInst As Integer = CInt(Me.mTargetInfo.ecuInst)

                   'Compare
                   If ecuInst <> Network.jGetECUInst(lECUPartner.name) Then returnCode = False
               End If
           End If

           If returnCode = True AndAlso Me.mTargetInfo.ecuPN <> "" Then
               'Compare
               If Me.mTargetInfo.ecuPN <> lECUPartner.GetECUPN() Then returnCode = False
           End If

           If returnCode = True AndAlso Me.mTargetInfo.ecuSN <> "" Then
               'Compare
               If Me.mTargetInfo.ecuSN <> lECUPartner.GetECUSN() Then returnCode = False
           End If

           If returnCode = True AndAlso Me.mTargetInfo.funcCode <> "" Then
               If IsNumeric(Me.mTargetInfo.funcCode) Then
                   Dim funcCode As Integer = CInt(Me.mTargetInfo.funcCode)
                   'Compare
                   If funcCode <> Network.jGetFuncCode(lECUPartner.name) Then returnCode = False
               End If
           End If

           If returnCode = True AndAlso Me.mTargetInfo.funcInst <> "" Then
               If IsNumeric(Me.mTargetInfo.funcInst) Then
                   Dim funcInst As Integer = CInt(Me.mTargetInfo.funcInst)
                   'Compare
                   If funcInst <> Network.jGetFuncInst(lECUPartner.name) Then returnCode = False
               End If
           End If

           If returnCode = True AndAlso Me.mTargetInfo.idNum <> "" Then
               If IsNumeric(Me.mTargetInfo.idNum) Then
                   Dim idNum As Integer = CInt(Me.mTargetInfo.idNum)
                   'Compare
                   If idNum <> (Network.jGetSerialNo(lECUPartner.name) And &HFFFF) Then returnCode = False
               End If
           End If

           If returnCode = True AndAlso Me.mTargetInfo.idNumExt <> "" Then
               If IsNumeric(Me.mTargetInfo.idNumExt) Then
                   Dim idNumExt As Integer = CInt(Me.mTargetInfo.idNumExt)
                   'Compare
                   If idNumExt <> Network.jGetProdFam(lECUPartner.name) Then returnCode = False
               End If
           End If

           If returnCode = True AndAlso Me.mTargetInfo.indGroup <> "" Then
               If IsNumeric(Me.mTargetInfo.indGroup) Then
                   Dim indGroup As Integer = CInt(Me.mTargetInfo.indGroup)
                   'Compare
                   If indGroup <> Network.jGetIndGrp(lECUPartner.name) Then returnCode = False
               End If
           End If

           If returnCode = True AndAlso Me.mTargetInfo.manuNum <> "" Then
               If IsNumeric(Me.mTargetInfo.manuNum) Then
                   Dim manuNum As Integer = CInt(Me.mTargetInfo.manuNum)
                   'Compare
                   If manuNum <> Network.jGetManfCode(lECUPartner.name) Then returnCode = False
               End If
           End If

           Return returnCode

       End Function

	''' <summary>
	''' Every field is a string so that empty can mean unset; numeric fields are converted only at
	''' comparison time.
	''' </summary>
	Public Structure TargetInformationStruct
		Dim devClass As String
		Dim devClassInst As String
		Dim ecuInst As String
		Dim ecuPN As String
		Dim ecuSN As String
		Dim funcCode As String
		Dim funcInst As String
		Dim idNum As String
		Dim idNumExt As String
		Dim indGroup As String
		Dim manuNum As String
	End Structure
End Class
