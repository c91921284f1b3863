Namespace My
    ''' <summary>
    ''' Пространство имён MyApplication.ApplicationEvents может содержать 
    ''' следующие события приложения:
    ''' 
    ''' <para> ShutDown    -- возникает после закрытия всех форм приложения.
    ''' Это событие не возникнет, если приложение завершается неожиданно.</para>
    ''' 
    ''' <para> Startup    -- возникает при запуске приложения, до создания
    ''' любых форм.</para>
    ''' 
    ''' <para> StartupNextInstance    -- возникает, когда однопоточное приложение
    ''' запускается, если не активна ни одна из форм. </para>
    ''' 
    ''' <para> NetworkAvailabilityChanged    -- возникает при присоединении 
    ''' или отключении сетевого подключения. </para>
    ''' 
    ''' <para> UnhandledException    -- этот обработчик событий позволяет 
    ''' перехватывать обработку исключений, которые возникли в приложении.
    ''' </para>
    ''' </summary>
    ''' <remarks></remarks>
    Partial Friend Class MyApplication
    End Class

End Namespace
