Imports System.Management
Imports BDELib.Classes
Imports Xunit

''' <summary>
''' Runs DecryptAsync against volumes added to the shared ManagementObjectSearcher.Volumes list,
''' which neither test clears. Distinct drive letters keep the tests apart.
''' </summary>
Public Class DecryptAsyncTests

  <Fact>
  Public Async Function DecryptsVolumeWithStoredAutoUnlockKeys() As Task
    ManagementObjectSearcher.Volumes.Add(New ManagementObject From {
      {"DriveLetter", "E:"}, {"ConversionStatus", 1}, {"EncryptionPercentage", 100}, {"IsAutoUnlockKeyStored", True}})
    Dim States As New List(Of VolumeConversionStatus)

    ' A stored auto-unlock key makes Decrypt fail, so a 0 result needs ClearAllAutoUnlockKeys to
    ' run first.
    Assert.Equal(0UI, Await Global.BDELib.BDELib.DecryptAsync("E"c, AddressOf States.Add))
    ' Each status poll lowers 100 by 25: 75, 50, 25, 0.
    Assert.Equal({75UI, 50UI, 25UI, 0UI}, States.Select(Function(State) State.Percentage))
    Assert.Equal(VolumeConversionStatus.FullyDecrypted, States.Last().Status)
  End Function

  <Fact>
  Public Async Function ReturnsErrorsWithoutProgress() As Task
    ManagementObjectSearcher.Volumes.Add(New ManagementObject From {
      {"DriveLetter", "F:"}, {"ConversionStatus", 0}, {"EncryptionPercentage", 0}, {"IsAutoUnlockKeyStored", False}})
    Dim Calls = 0

    ' ConversionStatus 0 makes Decrypt fail before any progress report.
    Assert.Equal(&H80310001UI, Await Global.BDELib.BDELib.DecryptAsync("F"c, Sub(State) Calls += 1))
    Assert.Equal(0, Calls)
    ' No volume has G:, so the searcher finds none.
    Assert.Equal(&H80004005UI, Await Global.BDELib.BDELib.DecryptAsync("G"c, Nothing))
  End Function

End Class
