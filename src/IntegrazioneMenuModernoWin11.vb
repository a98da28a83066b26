' Installs and removes a Windows 11 Explorer context-menu entry for the app by building, signing
' and registering a sparse MSIX package at run time. InstallaMenuModerno checks the OS build and
' the exe path, makes sure the extension binaries sit beside the exe, writes the script produced
' by CostruisciScriptInstallazione to disk and runs it elevated. The script reports failures
' through a text file that the caller reads back once the process has exited. RimuoviMenuModerno
' runs an unelevated encoded PowerShell command that removes the package by name. The public
' functions catch exceptions and report them through the ByRef errore argument with a False
' result.
Imports System.ComponentModel
Imports System.Diagnostics
Imports System.IO
Imports System.Text

Public Module IntegrazioneMenuModernoWin11

    ''' <summary>
    ''' The same CLSID is written into both Explorer verbs and into the COM class entry of the
    ''' manifest, so the verbs resolve to the surrogate-hosted comhost class; changing it here
    ''' changes all three places together.
    ''' </summary>
    Private Const ClsidComando As String = "8C52D586-61D4-4A1F-BFAD-BB303A099D73"
    ''' <summary>
    ''' Used as the manifest Identity name and as the name the install script uninstalls before
    ''' reinstalling; the removal script in RimuoviMenuModerno repeats this name as a literal, so
    ''' the two must be kept in step.
    ''' </summary>
    Private Const NomePacchetto As String = "Syvedex.FileFinder.ModernMenu"
    ''' <summary>
    ''' Serves both as the manifest Publisher and as the certificate subject the script searches for
    ''' and creates, so the signing certificate always matches the package identity.
    ''' </summary>
    Private Const PublisherPacchetto As String = "CN=FileFinder Modern Menu"
    Private Const VersionePacchetto As String = "1.0.0.0"

    ''' <summary>
    ''' Windows 11 is detected by build number alone: 10.0.19045 gives False, 10.0.22631 gives True.
    ''' </summary>
    Public Function SistemaSupportato() As Boolean
        Dim v = Environment.OSVersion.Version
        Return (v.Major >= 10 AndAlso v.Build >= 22000)
    End Function

    Public Function RimuoviMenuModerno(ByRef errore As String) As Boolean
        errore = ""
        Try
            ' With ErrorActionPreference Stop, a failing Remove-AppxPackage ends the script with a
            ' non-zero code; when the package is not installed, $p is null and the script exits 0,
            ' so removing an absent menu counts as success.
            Dim scriptRemove As String = "$ErrorActionPreference='Stop'; $p = Get-AppxPackage -Name 'Syvedex.FileFinder.ModernMenu' -ErrorAction SilentlyContinue; if($null -ne $p){ Remove-AppxPackage -Package $p.PackageFullName -ErrorAction Stop }; exit 0"
            ' -EncodedCommand expects Base64 of UTF-16LE text, which Encoding.Unicode produces;
            ' this avoids quoting the single quotes and dollar signs of the script on the command
            ' line.
            Dim b64 As String = Convert.ToBase64String(Encoding.Unicode.GetBytes(scriptRemove))
            Dim psi = New ProcessStartInfo("powershell.exe", "-NoProfile -ExecutionPolicy Bypass -EncodedCommand " & b64) With {
                .UseShellExecute = False,
                .CreateNoWindow = True,
                .RedirectStandardError = True,
                .RedirectStandardOutput = True
            }
            Using p = Process.Start(psi)
                If p Is Nothing Then
                    errore = "Impossibile avviare PowerShell per rimuovere il menu moderno."
                    Return False
                End If
                ' Both streams are read before WaitForExit so their text is available to build the
                ' error message.
                Dim stdout = p.StandardOutput.ReadToEnd()
                Dim stderr = p.StandardError.ReadToEnd()
                p.WaitForExit()
                If p.ExitCode = 0 Then Return True
                ' stderr comes first in the message; when both streams are empty the exit code is
                ' reported instead.
                errore = (stderr & vbCrLf & stdout).Trim()
                If String.IsNullOrWhiteSpace(errore) Then errore = "Remove-AppxPackage fallito (exit " & p.ExitCode & ")."
                Return False
            End Using
        Catch ex As Exception
            errore = ex.Message
            Return False
        End Try
    End Function

    Public Function InstallaMenuModerno(percorsoExe As String, ByRef errore As String) As Boolean
        errore = ""
        Try
            If Not SistemaSupportato() Then
                errore = "Menu moderno disponibile solo su Windows 11 (build 22000+)."
                Return False
            End If
            If String.IsNullOrWhiteSpace(percorsoExe) Then
                errore = "Percorso eseguibile non valido."
                Return False
            End If

            ' A relative path is resolved against the current directory; this full path is
            ' embedded in the script and its folder becomes the package's external location.
            Dim percorsoCompletoExe As String = Path.GetFullPath(percorsoExe)
            If Not File.Exists(percorsoCompletoExe) Then
                errore = "Eseguibile non trovato: " & percorsoCompletoExe
                Return False
            End If

            ' The binaries must sit in the exe's folder because the script passes that folder as
            ' -ExternalLocation and the manifest names comhost.dll by a relative path.
            If Not AssicuraBinariesEstensione(Path.GetDirectoryName(percorsoCompletoExe), errore) Then Return False

            ' Same folder the generated script derives from $env:LOCALAPPDATA, so the script, the
            ' error file, the package root and the .msix all live together.
            Dim cartellaLavoro As String = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "FileFinder", "ModernMenu")
            Directory.CreateDirectory(cartellaLavoro)

            Dim scriptPath As String = Path.Combine(cartellaLavoro, "install_modern_menu.ps1")
            Dim errorFile As String = Path.Combine(cartellaLavoro, "install_error.txt")
            ' A stale message from an earlier run is removed so it cannot be reported for this
            ' run; a failed delete is ignored because the script deletes the file again at its
            ' start.
            If File.Exists(errorFile) Then
                Try : File.Delete(errorFile) : Catch : End Try
            End If
            ' Encoding.UTF8 writes a byte-order mark, which lets Windows PowerShell read non-ASCII
            ' characters in the embedded paths correctly.
            File.WriteAllText(scriptPath, CostruisciScriptInstallazione(percorsoCompletoExe, errorFile), Encoding.UTF8)

            ' The runas verb needs UseShellExecute True, which rules out redirecting output; the
            ' only feedback is the exit code and the error file.
            Dim psi = New ProcessStartInfo("powershell.exe", "-NoProfile -ExecutionPolicy Bypass -File """ & scriptPath & """") With {.UseShellExecute = True, .Verb = "runas", .WindowStyle = ProcessWindowStyle.Hidden}
            Using p = Process.Start(psi)
                If p Is Nothing Then
                    errore = "Impossibile avviare il processo di installazione elevata."
                    Return False
                End If
                p.WaitForExit()
                ' Exit code 0 comes from the script's final line; the script's trap writes the
                ' error file and exits with 1.
                If p.ExitCode = 0 Then Return True

                If File.Exists(errorFile) Then errore = File.ReadAllText(errorFile).Trim()
                If String.IsNullOrWhiteSpace(errore) Then errore = "Installazione menu moderno non riuscita (exit code " & p.ExitCode & ")."
                Return False
            End Using
        Catch ex As Win32Exception When ex.NativeErrorCode = 1223
            errore = "Operazione annullata dall'utente (prompt amministratore)."
            Return False
        Catch ex As Exception
            errore = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Returns True when the four extension files are present in cartellaApp, first as found,
    ''' otherwise after trying to build the ModernContext project and copy its output there.
    ''' </summary>
    Private Function AssicuraBinariesEstensione(cartellaApp As String, ByRef errore As String) As Boolean
        errore = ""
        If String.IsNullOrWhiteSpace(cartellaApp) OrElse Not Directory.Exists(cartellaApp) Then
            errore = "Cartella applicazione non valida."
            Return False
        End If

        Dim required = {
            "FileFinder.ModernContext.dll",
            "FileFinder.ModernContext.comhost.dll",
            "FileFinder.ModernContext.deps.json",
            "FileFinder.ModernContext.runtimeconfig.json"
        }

        If TuttiPresenti(cartellaApp, required) Then Return True

        ' Fallback for running from a build folder: look upward for FileFinder.vbproj and build
        ' the ModernContext project beside it.
        Dim rootProgetto = TrovaRootProgetto(cartellaApp)
        If Not String.IsNullOrWhiteSpace(rootProgetto) Then
            Dim proj = Path.Combine(rootProgetto, "ModernContext", "FileFinder.ModernContext.csproj")
            If File.Exists(proj) Then
                ' A failed build is not reported by itself; the presence check that follows
                ' decides the result.
                Dim buildOk = EseguiProcesso("dotnet", "build """ & proj & """ -c Release --nologo", rootProgetto)
                If buildOk Then
                    ' The output folder assumes this target framework; if the project builds
                    ' elsewhere, nothing is copied and the next check fails.
                    Dim buildOut = Path.Combine(rootProgetto, "ModernContext", "bin", "Release", "net10.0-windows")
                    CopiaRequired(buildOut, cartellaApp, required)
                End If
            End If
        End If

        If TuttiPresenti(cartellaApp, required) Then Return True

        errore = "File estensione moderna mancanti. Compila il progetto ModernContext o distribuisci i file FileFinder.ModernContext.* accanto a FileFinder.exe."
        Return False
    End Function

    ''' <summary>
    ''' Returns True only if every listed file exists in cartella; an empty list gives True.
    ''' </summary>
    Private Function TuttiPresenti(cartella As String, files As IEnumerable(Of String)) As Boolean
        For Each f In files
            If Not File.Exists(Path.Combine(cartella, f)) Then Return False
        Next
        Return True
    End Function

    ''' <summary>
    ''' Copies whichever listed files exist in sourceDir, overwriting targets; a missing source
    ''' folder or file is skipped silently.
    ''' </summary>
    Private Sub CopiaRequired(sourceDir As String, targetDir As String, files As IEnumerable(Of String))
        If String.IsNullOrWhiteSpace(sourceDir) OrElse Not Directory.Exists(sourceDir) Then Return
        For Each f In files
            Dim s = Path.Combine(sourceDir, f)
            Dim d = Path.Combine(targetDir, f)
            If File.Exists(s) Then
                File.Copy(s, d, True)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Checks startDir and up to eight parents, nine levels in all, stopping early at the drive
    ''' root; for a start at ...\FileFinder\bin\Release\net10.0-windows the project folder is found
    ''' on the fourth check. Returns an empty string when not found.
    ''' </summary>
    Private Function TrovaRootProgetto(startDir As String) As String
        Dim dir = New DirectoryInfo(startDir)
        For i = 0 To 8
            If dir Is Nothing Then Exit For
            Dim f = Path.Combine(dir.FullName, "FileFinder.vbproj")
            If File.Exists(f) Then Return dir.FullName
            dir = dir.Parent
        Next
        Return ""
    End Function

    ''' <summary>
    ''' Returns True only when the process starts and exits with code 0; any exception gives False.
    ''' </summary>
    Private Function EseguiProcesso(fileName As String, args As String, workDir As String) As Boolean
        Try
            Dim psi = New ProcessStartInfo(fileName, args) With {
                .UseShellExecute = False,
                .CreateNoWindow = True,
                .RedirectStandardOutput = True,
                .RedirectStandardError = True,
                .WorkingDirectory = workDir
            }
            Using p = Process.Start(psi)
                If p Is Nothing Then Return False
                ' Both pipes are read to the end, so long build output cannot fill one and block.
                Dim errori = p.StandardError.ReadToEndAsync()
                p.StandardOutput.ReadToEnd()
                ' The stderr task is awaited before WaitForExit so the exit code is read only
                ' after both pipes are drained.
                errori.Wait()
                p.WaitForExit()
                Return (p.ExitCode = 0)
            End Using
        Catch
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Builds the elevated install script: stage a package root, write the manifest, verify the
    ''' binaries, pack with makeappx, get or create a signing certificate, trust it, sign, then
    ''' replace any previous install.
    ''' </summary>
    Private Function CostruisciScriptInstallazione(percorsoExe As String, percorsoErrore As String) As String
        ' Both paths go inside single-quoted PowerShell literals, where a quote is escaped by
        ' doubling it.
        Dim exePs = EscapePs(percorsoExe)
        Dim errPs = EscapePs(percorsoErrore)

        Dim sb = New StringBuilder()
        sb.AppendLine("$ErrorActionPreference = 'Stop'")
        sb.AppendLine("$percorsoExe = '" & exePs & "'")
        sb.AppendLine("$percorsoErrore = '" & errPs & "'")
        ' With ErrorActionPreference Stop, cmdlet errors and throws become terminating, so this
        ' trap catches each of them, writes the error text to the file the caller reads and exits
        ' with code 1.
        sb.AppendLine("trap { $_ | Out-String | Set-Content -Path $percorsoErrore -Encoding UTF8; exit 1 }")
        sb.AppendLine("$clsid = '" & ClsidComando & "'")
        sb.AppendLine("$packageName = '" & NomePacchetto & "'")
        sb.AppendLine("$publisher = '" & EscapePs(PublisherPacchetto) & "'")
        sb.AppendLine("$version = '" & VersionePacchetto & "'")
        sb.AppendLine("$cartellaApp = Split-Path -Parent $percorsoExe")
        ' Names the same working folder as cartellaLavoro in InstallaMenuModerno.
        sb.AppendLine("$workDir = Join-Path $env:LOCALAPPDATA 'FileFinder\\ModernMenu'")
        sb.AppendLine("$pkgRoot = Join-Path $workDir 'PkgRoot'")
        sb.AppendLine("$assetDir = Join-Path $pkgRoot 'Assets'")
        sb.AppendLine("$pkgFile = Join-Path $workDir 'FileFinder.ModernMenu.msix'")
        sb.AppendLine("if (Test-Path $percorsoErrore) { Remove-Item $percorsoErrore -Force -ErrorAction SilentlyContinue }")
        sb.AppendLine("New-Item -ItemType Directory -Path $workDir -Force | Out-Null")
        ' The package root is rebuilt from scratch so files from an earlier run cannot end up in
        ' the package.
        sb.AppendLine("if (Test-Path $pkgRoot) { Remove-Item -Recurse -Force $pkgRoot }")
        sb.AppendLine("New-Item -ItemType Directory -Path $assetDir -Force | Out-Null")
        ' The one app icon is copied under the three asset names the manifest references.
        sb.AppendLine("$iconSrc = Join-Path $cartellaApp '48x48_FileFinder.png'")
        sb.AppendLine("if (!(Test-Path $iconSrc)) { throw 'Icona 48x48_FileFinder.png non trovata nella cartella app.' }")
        sb.AppendLine("Copy-Item $iconSrc (Join-Path $assetDir 'Square44x44Logo.png') -Force")
        sb.AppendLine("Copy-Item $iconSrc (Join-Path $assetDir 'Square150x150Logo.png') -Force")
        sb.AppendLine("Copy-Item $iconSrc (Join-Path $assetDir 'StoreLogo.png') -Force")
        ' Puts in the package root the file named by the Application Executable attribute.
        sb.AppendLine("Copy-Item $percorsoExe (Join-Path $pkgRoot 'FileFinder.exe') -Force")
        ' A single-quoted here-string is taken literally, so nothing in the manifest is expanded
        ' by PowerShell; all values are concatenated in VB beforehand.
        sb.AppendLine("$manifest = @'")
        sb.AppendLine("<?xml version=""1.0"" encoding=""utf-8""?>")
        sb.AppendLine("<Package")
        sb.AppendLine("  xmlns=""http://schemas.microsoft.com/appx/manifest/foundation/windows10""")
        sb.AppendLine("  xmlns:uap=""http://schemas.microsoft.com/appx/manifest/uap/windows10""")
        sb.AppendLine("  xmlns:rescap=""http://schemas.microsoft.com/appx/manifest/foundation/windows10/restrictedcapabilities""")
        sb.AppendLine("  xmlns:desktop4=""http://schemas.microsoft.com/appx/manifest/desktop/windows10/4""")
        sb.AppendLine("  xmlns:desktop5=""http://schemas.microsoft.com/appx/manifest/desktop/windows10/5""")
        sb.AppendLine("  xmlns:uap10=""http://schemas.microsoft.com/appx/manifest/uap/windows10/10""")
        sb.AppendLine("  xmlns:com=""http://schemas.microsoft.com/appx/manifest/com/windows10""")
        sb.AppendLine("  IgnorableNamespaces=""uap rescap desktop4 desktop5 uap10 com"">")
        ' The publisher is XML-escaped for the attribute; the current value needs no escaping, but
        ' a changed one might.
        sb.AppendLine("  <Identity Name=""" & NomePacchetto & """ ProcessorArchitecture=""x64"" Publisher=""" & EscapeXml(PublisherPacchetto) & """ Version=""" & VersionePacchetto & """ />")
        sb.AppendLine("  <Properties>")
        sb.AppendLine("    <DisplayName>FileFinder Modern Menu</DisplayName>")
        sb.AppendLine("    <PublisherDisplayName>FileFinder</PublisherDisplayName>")
        sb.AppendLine("    <Logo>Assets\StoreLogo.png</Logo>")
        ' Allowing external content makes this a sparse package whose files come from the folder
        ' given to -ExternalLocation.
        sb.AppendLine("    <uap10:AllowExternalContent>true</uap10:AllowExternalContent>")
        sb.AppendLine("  </Properties>")
        sb.AppendLine("  <Resources>")
        sb.AppendLine("    <Resource Language=""it-it"" />")
        sb.AppendLine("  </Resources>")
        sb.AppendLine("  <Dependencies>")
        sb.AppendLine("    <TargetDeviceFamily Name=""Windows.Desktop"" MinVersion=""10.0.22000.0"" MaxVersionTested=""10.0.26100.0"" />")
        sb.AppendLine("  </Dependencies>")
        sb.AppendLine("  <Capabilities>")
        sb.AppendLine("    <rescap:Capability Name=""runFullTrust"" />")
        sb.AppendLine("    <rescap:Capability Name=""unvirtualizedResources"" />")
        sb.AppendLine("  </Capabilities>")
        sb.AppendLine("  <Applications>")
        sb.AppendLine("    <Application Id=""FileFinderModern"" Executable=""FileFinder.exe"" uap10:RuntimeBehavior=""win32App"" uap10:TrustLevel=""mediumIL"">")
        sb.AppendLine("      <uap:VisualElements AppListEntry=""none"" DisplayName=""FileFinder"" Description=""FileFinder"" BackgroundColor=""transparent"" Square44x44Logo=""Assets\Square44x44Logo.png"" Square150x150Logo=""Assets\Square150x150Logo.png"" />")
        sb.AppendLine("      <Extensions>")
        sb.AppendLine("        <desktop4:Extension Category=""windows.fileExplorerContextMenus"">")
        sb.AppendLine("          <desktop4:FileExplorerContextMenus>")
        ' The verb is offered only for folders and drives, both bound to the same COM class.
        sb.AppendLine("            <desktop5:ItemType Type=""Directory"">")
        sb.AppendLine("              <desktop5:Verb Id=""FileFinderDirectoryVerb"" Clsid=""" & ClsidComando & """ />")
        sb.AppendLine("            </desktop5:ItemType>")
        sb.AppendLine("            <desktop5:ItemType Type=""Drive"">")
        sb.AppendLine("              <desktop5:Verb Id=""FileFinderDriveVerb"" Clsid=""" & ClsidComando & """ />")
        sb.AppendLine("            </desktop5:ItemType>")
        sb.AppendLine("          </desktop4:FileExplorerContextMenus>")
        sb.AppendLine("        </desktop4:Extension>")
        sb.AppendLine("        <com:Extension Category=""windows.comServer"">")
        sb.AppendLine("          <com:ComServer>")
        sb.AppendLine("            <com:SurrogateServer DisplayName=""FileFinder context command"">")
        ' The comhost path is resolved relative to the external location, that is the exe's
        ' folder.
        sb.AppendLine("              <com:Class Id=""" & ClsidComando & """ Path=""FileFinder.ModernContext.comhost.dll"" ThreadingModel=""STA"" />")
        sb.AppendLine("            </com:SurrogateServer>")
        sb.AppendLine("          </com:ComServer>")
        sb.AppendLine("        </com:Extension>")
        sb.AppendLine("      </Extensions>")
        sb.AppendLine("    </Application>")
        sb.AppendLine("  </Applications>")
        sb.AppendLine("</Package>")
        sb.AppendLine("'@")
        sb.AppendLine("Set-Content -Path (Join-Path $pkgRoot 'AppxManifest.xml') -Value $manifest -Encoding UTF8")
        sb.AppendLine("$requiredFiles = @(")
        sb.AppendLine("  'FileFinder.ModernContext.dll',")
        sb.AppendLine("  'FileFinder.ModernContext.comhost.dll',")
        sb.AppendLine("  'FileFinder.ModernContext.deps.json',")
        sb.AppendLine("  'FileFinder.ModernContext.runtimeconfig.json'")
        sb.AppendLine(")")
        ' The files are checked again inside the elevated script, since the install fails without
        ' them.
        sb.AppendLine("foreach($f in $requiredFiles){ if(!(Test-Path (Join-Path $cartellaApp $f))){ throw ('File mancante per menu moderno: ' + $f) } }")
        ' makeappx and signtool are taken from the NuGet cache of
        ' Microsoft.Windows.SDK.BuildTools; descending sort on the full path picks the lexically
        ' greatest match, so a path with version 10.0.9 would sort above 10.0.22621.
        sb.AppendLine("$makeappx = Get-ChildItem -Path (Join-Path $env:USERPROFILE '.nuget\packages\microsoft.windows.sdk.buildtools\*\bin\*\x64\makeappx.exe') -ErrorAction SilentlyContinue | Sort-Object FullName -Descending | Select-Object -First 1")
        sb.AppendLine("$signtool = Get-ChildItem -Path (Join-Path $env:USERPROFILE '.nuget\packages\microsoft.windows.sdk.buildtools\*\bin\*\x64\signtool.exe') -ErrorAction SilentlyContinue | Sort-Object FullName -Descending | Select-Object -First 1")
        sb.AppendLine("if($null -eq $makeappx){ throw 'makeappx.exe non trovato. Ripristina il pacchetto Microsoft.Windows.SDK.BuildTools.' }")
        sb.AppendLine("if($null -eq $signtool){ throw 'signtool.exe non trovato. Ripristina il pacchetto Microsoft.Windows.SDK.BuildTools.' }")
        sb.AppendLine("if(Test-Path $pkgFile){ Remove-Item $pkgFile -Force }")
        sb.AppendLine("& $makeappx.FullName pack /d $pkgRoot /p $pkgFile /o | Out-Null")
        ' An existing certificate whose subject equals the publisher is reused, so repeated
        ' installs do not create new ones.
        sb.AppendLine("$cert = Get-ChildItem Cert:\LocalMachine\My | Where-Object { $_.Subject -eq $publisher } | Select-Object -First 1")
        sb.AppendLine("if($null -eq $cert){")
        sb.AppendLine("  $cert = New-SelfSignedCertificate -Type Custom -KeyExportPolicy Exportable -KeyUsage DigitalSignature -CertStoreLocation 'Cert:\LocalMachine\My' -Subject $publisher -FriendlyName 'FileFinder Modern Menu' -TextExtension @('2.5.29.37={text}1.3.6.1.5.5.7.3.3','2.5.29.19={text}')")
        sb.AppendLine("}")
        ' A fresh random password protects only the temporary .pfx and is passed to signtool
        ' below.
        sb.AppendLine("$pwdText = [Guid]::NewGuid().ToString('N') + 'Aa1!'")
        sb.AppendLine("$pwd = ConvertTo-SecureString $pwdText -AsPlainText -Force")
        sb.AppendLine("$pfxPath = Join-Path $workDir 'modern_menu_sign.pfx'")
        sb.AppendLine("$cerPath = Join-Path $workDir 'modern_menu_sign.cer'")
        sb.AppendLine("Export-PfxCertificate -Cert $cert -FilePath $pfxPath -Password $pwd -Force | Out-Null")
        sb.AppendLine("Export-Certificate -Cert $cert -FilePath $cerPath -Force | Out-Null")
        ' The certificate is imported into LocalMachine Root and TrustedPeople so the signature on
        ' the package is trusted when Add-AppxPackage installs it.
        sb.AppendLine("Import-Certificate -FilePath $cerPath -CertStoreLocation 'Cert:\LocalMachine\Root' | Out-Null")
        sb.AppendLine("Import-Certificate -FilePath $cerPath -CertStoreLocation 'Cert:\LocalMachine\TrustedPeople' | Out-Null")
        sb.AppendLine("& $signtool.FullName sign /fd SHA256 /f $pfxPath /p $pwdText $pkgFile | Out-Null")
        ' Any installed copy is removed first, with errors silenced so a first install proceeds.
        sb.AppendLine("Get-AppxPackage -Name $packageName -ErrorAction SilentlyContinue | Remove-AppxPackage -ErrorAction SilentlyContinue")
        ' The exe's folder becomes the external location that supplies the sparse package's files
        ' at run time.
        sb.AppendLine("Add-AppxPackage -Path $pkgFile -ExternalLocation $cartellaApp -ForceUpdateFromAnyVersion -ForceApplicationShutdown")
        sb.AppendLine("exit 0")

        Return sb.ToString()
    End Function

    Private Function EscapePs(testo As String) As String
        ' A null argument yields an empty string.
        Return (If(testo, "")).Replace("'", "''")
    End Function

    Private Function EscapeXml(testo As String) As String
        If testo Is Nothing Then Return ""
        ' The ampersand is replaced first so the entities added by the later replacements are not
        ' escaped again; apostrophes stay as they are because attribute values use double quotes.
        Return testo _
            .Replace("&", "&amp;") _
            .Replace("""", "&quot;") _
            .Replace("<", "&lt;") _
            .Replace(">", "&gt;")
    End Function

End Module
