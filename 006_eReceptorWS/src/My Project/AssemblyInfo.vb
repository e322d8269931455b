' log4net is set up for the web service by eReceptorLog's configurator: one log file a day, named WS.
<Assembly: eReceptor_Log.MyConfigurator("WS", True)>
