' Stand-in for the Windows programs the WinApp's installation and update items run from what they
' download (FrmInicial.DotNetFramework/.SQLServer/.IIS/.DownloadWinAppWebApp): the .NET Framework 3.5 and 4.8 setups, SQL Server Express
' 2014's install.bat, IIS URL Rewrite's .msi and the WinApp's copy.bat (winapp.zip's __copy.txt).
' scripts/start.sh puts this one program under each of those names in the central's install/ zips;
' Mono runs a .NET program whatever its name. It installs nothing: it records that it ran, its path
' and its arguments as a line of setup.log in the working folder, and ends with 0.
Imports System.IO

Module Program

    Function Main(args As String()) As Integer
        File.AppendAllText("setup.log", $"{Now:yyyy-MM-dd HH:mm:ss} {Environment.GetCommandLineArgs()(0)} {String.Join(" ", args)}{Environment.NewLine}")
        Return 0
    End Function

End Module
