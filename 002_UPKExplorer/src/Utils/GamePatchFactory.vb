' Writes a stub game-patch folder. It creates the directory if it is absent, then serializes
' package extensions, object descriptors and the component's game definition to XML files named by
' each export file name.
Imports UPK.Utils.GameProfiles
Imports UPK.Utils.ObjectDescriptors
Imports System.IO
Imports UPK.Utils

Namespace Utils
Public Class GamePatchFactory


   Public Shared Sub CreateGamePatchStub(gamepatchDirectory As DirectoryInfo, gameComponent As IGameComponent)
      If Not gamepatchDirectory.Exists Then gamepatchDirectory.Create

      Dim path As String = System.IO.Path.Combine(gamepatchDirectory.FullName, UPK.Utils.GameProfiles.PackageExtensions.ExportFileName)
      GameProfiles.PackageExtensions.ToXmlFile(path)

      path = System.IO.Path.Combine(gamepatchDirectory.FullName, UPK.Utils.ObjectDescriptors.ObjectDescriptors.ExportFileName)
      GameProfiles.ObjectDescriptors.ToXmlFile(path)

      path = System.IO.Path.Combine(gamepatchDirectory.FullName, Game.ExportFileName)
      gameComponent.Game.ToXmlFile(path)

      ' The remapping file location is derived from the game file's path, which is why path holds
      ' the game file when this call is made.
      Dim fileInfo As FileInfo = IdRemappingsManager.GetRemappingFileInfo(New FileInfo(path), True)
      gameComponent.Game.IdRemappings.ToXmlFile(fileInfo.FullName)
   End Sub


End Class
End Namespace
