Imports System.IO
Imports Microsoft.Xna.Framework
Imports Ixteria.Foundation.IO
Imports Ixteria.Resources.ContentManagers

' Mono's WinForms and libgdiplus are not safe to use from several threads at once (the test host
' crashed now and then), so the test classes, which make windows and bitmaps, run one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' A game with its graphics device and a game directory the test fills, holding its content under
''' "Game" as the player does: Hero.xnb (a 4 by 2 PNG), Hello.txt, Beep.xnb (a WAV) and Hud.xnb (a
''' font). Game.Content is a GameDirectoryContentManager over it, as GameRender sets it.
''' </summary>
Public Class GameFixture
    Implements IDisposable

    Public ReadOnly Game As New Game()
    Public ReadOnly Root As String = Path.Combine(Path.GetTempPath(), "ixres-" & Guid.NewGuid().ToString("N"))
    Public ReadOnly Storage As FileSystemGameDirectory

    Public Sub New()
        Dim manager As New GraphicsDeviceManager(Game)
        manager.ApplyChanges()
        Directory.CreateDirectory(Path.Combine(Root, "Game"))
        File.WriteAllBytes(Path.Combine(Root, "Game", "Hero.xnb"), Resource("Hero.xnb"))
        File.WriteAllBytes(Path.Combine(Root, "Game", "Hello.txt"), Resource("Hello.txt"))
        File.WriteAllBytes(Path.Combine(Root, "Game", "Beep.xnb"), Wave(0.2))
        File.WriteAllBytes(Path.Combine(Root, "Game", "Hud.xnb"), New Byte() {0})
        Storage = New FileSystemGameDirectory(Root)
        Game.Content = New GameDirectoryContentManager(Game.Content.ServiceProvider, "Game", Storage)
    End Sub

    Public Shared Function Resource(asset As String) As Byte()
        Using s = GetType(GameFixture).Assembly.GetManifestResourceStream("IxteriaResources.Tests." & asset), ms As New MemoryStream
            s.CopyTo(ms)
            Return ms.ToArray
        End Using
    End Function

    ''' <summary>A silent 8 kHz, 16-bit mono PCM WAV of the given length.</summary>
    Public Shared Function Wave(seconds As Double) As Byte()
        Dim dataLength = CInt(8000 * seconds) * 2
        Using ms As New MemoryStream, w As New BinaryWriter(ms)
            w.Write(Text.Encoding.ASCII.GetBytes("RIFF")) : w.Write(36 + dataLength)
            w.Write(Text.Encoding.ASCII.GetBytes("WAVEfmt ")) : w.Write(16)
            w.Write(CShort(1)) : w.Write(CShort(1)) : w.Write(8000) : w.Write(16000)
            w.Write(CShort(2)) : w.Write(CShort(16))
            w.Write(Text.Encoding.ASCII.GetBytes("data")) : w.Write(dataLength)
            w.Write(New Byte(dataLength - 1) {})
            Return ms.ToArray
        End Using
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        Game.Dispose()
        Directory.Delete(Root, True)
    End Sub
End Class
