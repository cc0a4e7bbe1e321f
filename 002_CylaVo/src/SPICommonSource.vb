''' <summary>
''' The SPICommon instance this library reads product names through, created on first use.
''' </summary>
Module SPICommonSource

    Private m_cSPI As SPICommonLib4.SPICommon = Nothing

    Friend ReadOnly Property cSPI As SPICommonLib4.SPICommon
        Get
            If m_cSPI Is Nothing Then
                ' The running product version is this library's own.
                Dim VersionInfo As FileVersionInfo = FileVersionInfo.GetVersionInfo(GetType(SPICommonSource).Assembly.Location)
                m_cSPI = New SPICommonLib4.SPICommon("SPI", Nothing, VersionInfo.ProductVersion, VersionInfo.FileVersion, False, Nothing)
            End If
            Return m_cSPI
        End Get
    End Property

End Module
