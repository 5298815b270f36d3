' Stand-in for the host platform's trace log, TORTERIO.BLL.Trace.WriteLog: a trace entry is a row of T_FM_LOG (LEVEL,
' APP_NAME, SUBAPP_NAME, MSG, CONTEXT, TEXT, CRDATE), written as a parameterised INSERT through the
' data source handed in.
Imports TORTERIO.XMLStructure

Namespace TORTERIO.BLL.Trace

    Partial Public Module TraceLog
        Public Sub WriteLog(ds As TORTERIODataSource, level As Integer, appName As String, subAppName As String, msg As String, context As String, text As String, flag As Boolean)
            log4net.LogManager.GetLogger(GetType(TraceLog)).Info(String.Format("{0}/{1}: {2}", appName, subAppName, msg))
            ds.ExcecuteNonQuery("INSERT INTO T_FM_LOG (LEVEL, APP_NAME, SUBAPP_NAME, MSG, CONTEXT, TEXT, CRDATE) VALUES (@level, @app, @subapp, @msg, @context, @text, @crdate)",
                                ds.GetNewParameter("@level", level), ds.GetNewParameter("@app", If(appName, "")), ds.GetNewParameter("@subapp", If(subAppName, "")),
                                ds.GetNewParameter("@msg", If(msg, "")), ds.GetNewParameter("@context", If(context, "")), ds.GetNewParameter("@text", If(text, "")),
                                ds.GetNewParameter("@crdate", DateTime.Now))
        End Sub
    End Module

End Namespace
