''' <summary>
''' The library's SPICommon instance, created on first use, and the error report that goes
''' through it.
''' </summary>
Public Module SPICommonSource

    Private m_cSPI As SPICommon

    ''' <summary>
    ''' Created on first read.
    ''' </summary>
    Public ReadOnly Property cSPI As SPICommon
        Get
            If m_cSPI Is Nothing Then
                Dim Version As FileVersionInfo = FileVersionInfo.GetVersionInfo(Assembly.GetExecutingAssembly().Location)
                m_cSPI = New SPICommon("SPI", Nothing, Version.ProductVersion, Version.FileVersion, False, Nothing)
            End If
            Return m_cSPI
        End Get
    End Property

    ''' <summary>
    ''' Records the exception as this thread's error and logs it; the log is flushed when the error
    ''' carries a number.
    ''' </summary>
    Public Sub SPI_AssertNotify(ByVal Exception As Exception, Optional ByVal Desc As String = "", Optional ByVal Suffix As String = "")
        cSPI.SPI_ErrAttach(0, Desc, Ex:=Exception, Suffix:=Suffix)
        If cSPI.SPI_ThreadException.ErrNumber <> 0 Then
            cSPI.cSPILog.FlushBufferedLinesAllThreads()
        End If
    End Sub

End Module
