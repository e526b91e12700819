Imports System.Management
Imports Types_v090 = BDELib.Types_v090
Imports BDELib.Classes

Namespace Helpers
Partial Public Class VolumeHelper

  ''' <summary>
  ''' Decrypts an encrypted volume that doesn't require a passphrase to decrypt.
  ''' </summary>
  ''' <param name="DriveLetter"></param>
  ''' <param name="UpdateProgressCallBack">Sets the decryption status "Percentage" value.</param>
  ''' <returns>Returns 0 if the decryption proccess were completed without errors. Returns an HRESULT with the error information if any error were thrown.</returns>
  Public Async Shared Function StartVolumeDecryption(DriveLetter As Char,
                                                     UpdateProgressCallBack As Action(Of VolumeConversionStatus)) As Task(Of UInteger)
    Try
      ' Auto-unlock keys are cleared first; a nonzero result from clearing aborts before Decrypt
      ' is invoked.
      If IsVolumeAutoUnlockable(DriveLetter) Then
        Dim res = ClearVolumeAutoUnlockKeys(DriveLetter)
        If res <> 0 Then Throw New Exception
      End If

      Using EncryptedVolume As ManagementObject =
        GetEncryptedVolumeManagementInstance(DriveLetter)
        If EncryptedVolume Is Nothing Then Throw New Exception

        Using ReturnVal As ManagementBaseObject =
          EncryptedVolume.InvokeMethod(
                "Decrypt",
                EncryptedVolume.GetMethodParameters("Decrypt"), Nothing)

          If ReturnVal Is Nothing Then Throw New Exception

          If ReturnVal IsNot Nothing AndAlso
            (ReturnVal("ReturnValue") <> 0) Then

            ' A nonzero WMI ReturnValue is passed through unchanged, and the callback is never called.
            Return CType(ReturnVal("ReturnValue"), UInteger)

          ElseIf UpdateProgressCallBack IsNot Nothing Then
            Dim state As VolumeConversionStatus

            ' Polls every 50 ms; the callback also receives a Nothing state, which fails the call.
            Do
              state =
                GetVolumeConversionStatus(DriveLetter,
                      Types_v090.CONVERSION_INFORMATION_CLASS.
                                        ConversionStatus)

              Call UpdateProgressCallBack(state)

              If state Is Nothing Then Throw New Exception
              If state.Status = VolumeConversionStatus.FullyDecrypted Then Exit Do

              Await Task.Delay(50)
            Loop
          End If
        End Using
      End Using

      Return 0

    Catch ex As Exception
      ' Every exception, including the bare ones thrown above, collapses to E_FAIL.
      Return &H80004005UI
    End Try
  End Function

  ''' <summary>Gets the drive's Win32_EncryptableVolume instance, or Nothing.</summary>
  Public Shared Function GetEncryptedVolumeManagementInstance(DriveLetter As Char) As ManagementObject
    Return New ManagementObjectSearcher("root\CIMV2\Security\MicrosoftVolumeEncryption",
      $"SELECT * FROM Win32_EncryptableVolume WHERE DriveLetter = '{DriveLetter}:'").Get().OfType(Of ManagementObject).FirstOrDefault()
  End Function

  ''' <summary>Tells whether auto-unlock keys are stored for the volume; False where there is none.</summary>
  Public Shared Function IsVolumeAutoUnlockable(DriveLetter As Char) As Boolean
    Return CBool(GetEncryptedVolumeManagementInstance(DriveLetter)?.InvokeMethod("IsAutoUnlockKeyStored", Nothing, Nothing)?("IsAutoUnlockKeyStored"))
  End Function

  ''' <summary>Clears the volume's stored auto-unlock keys; returns the WMI ReturnValue.</summary>
  Public Shared Function ClearVolumeAutoUnlockKeys(DriveLetter As Char) As UInteger
    Return GetEncryptedVolumeManagementInstance(DriveLetter)?.InvokeMethod("ClearAllAutoUnlockKeys", Nothing, Nothing)?("ReturnValue")
  End Function

  ''' <summary>Gets the volume's conversion status; Nothing where there is no volume or WMI fails.</summary>
  Public Shared Function GetVolumeConversionStatus(DriveLetter As Char, InformationClass As Types_v090.CONVERSION_INFORMATION_CLASS) As VolumeConversionStatus
    Dim Result = GetEncryptedVolumeManagementInstance(DriveLetter)?.InvokeMethod("Get" & InformationClass.ToString(), Nothing, Nothing)
    If Result Is Nothing OrElse Result("ReturnValue") <> 0 Then Return Nothing
    Return New VolumeConversionStatus With {.Status = Result("ConversionStatus"), .Percentage = Result("EncryptionPercentage")}
  End Function

End Class
End Namespace
