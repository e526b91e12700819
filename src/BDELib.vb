Imports BDELib.Classes

Public Class BDELib

  ''' <summary>
  ''' Decrypts an encrypted volume that doesn't require a passphrase to decrypt.
  ''' </summary>
  ''' <param name="DriveLetter"></param>
  ''' <param name="UpdateProgressCallBack">Sets the decryption status "Percentage" value.</param>
  ''' <returns>Returns 0 if the decryption proccess were completed without errors. Returns an HRESULT with the error information if any error were thrown.</returns>
  Public Shared Async Function DecryptAsync(DriveLetter As Char,
                                            UpdateProgressCallBack As Action(Of VolumeConversionStatus)) As Task(Of UInteger)
    ' With a callback, the task completes only once polling sees the drive fully decrypted;
    ' without one, 0 means decryption merely started.
    Dim result As UInteger =
      Await Global.BDELib.Helpers.VolumeHelper.
            StartVolumeDecryption(DriveLetter, UpdateProgressCallBack)
    Return result
  End Function

End Class
