''' <summary>
''' Holds the application's global state as one module of public fields and constants, so any code
''' in the program reads and writes the same values without passing them between methods. Fixed
''' settings such as the version, the request timeout and the update prompt texts sit beside mutable
''' values: service addresses, send intervals, the local database connection string, the current
''' driver, truck, route, farmer, collection, transfer and incident, and one loaded flag per form.
''' Field initializers run once, when the module is first used, so the environment settings and the
''' connection string are read only at that moment.
''' </summary>
Module Variables
    Public imei As String
    Public Const version_app As String = "1.4.0"
    Public modo_app As Integer
    Public Const MODELO_INTERMEC As Boolean = True

    ''' <summary>
    ''' Plain mutable fields, so the defaults of 30 and 1 hold until some code assigns new values.
    ''' </summary>
    Public intervaloEnvio As Integer = 30
    Public intervaloSemaforo As Integer = 1
    ''' <summary>
    ''' Starts empty and is not derived from Url or UrlBackUp, so it stays empty until code sets it.
    ''' </summary>
    Public serviceUrl As String = ""

    ''' <summary>
    ''' The service's normal and backup addresses; the settings DORTETRO_URL and DORTETRO_URL_BACKUP
    ''' (environment variables) point them elsewhere.
    ''' </summary>
    Public Url As String = If(Environment.GetEnvironmentVariable("DORTETRO_URL"), "http://service.example/mobile/act.v3.php")
    ''' <summary>
    ''' The two-argument If falls back to the built-in address only when GetEnvironmentVariable
    ''' returns Nothing, which is when the variable is not defined.
    ''' </summary>
    Public UrlBackUp As String = If(Environment.GetEnvironmentVariable("DORTETRO_URL_BACKUP"), "http://backup.example/mobile/act.v3.php")

    Public cad_titular_informe As String = String.Empty

    Public Const len_cabecera As Integer = 37

    Public modal_abierto As Boolean = False

    ''' <summary>
    ''' The update dialog texts are in Spanish. mensaje_actualizacion_automatica offers OK to start
    ''' and CANCELAR to postpone, while the _inicio and _manual texts mention only OK.
    ''' </summary>
    Public Const titulo_mensaje_actualizacion As String = "Actualizar Datos"
    Public Const mensaje_actualizacion As String = ""
    Public Const mensaje_actualizacion_inicio As String = "Es necesario una actualización de los datos de la aplicación. Al pulsar en OK se procedera a la actualización de los datos."
    Public Const mensaje_actualizacion_manual As String = "¿Desea forzar una actualización de datos?. Pulse OK y el proceso comenzará en cuanto sea posible."
    Public Const mensaje_post_cancelacion_actualizacion_inicio As String = "Por favor, recuerde actualizar la aplicación lo antes posible. Gracias."
    Public Const mensaje_actualizacion_automatica As String = "Es necesario una actualización de las rutas. Con OK se iniciara la actualización. Con CANCELAR la actualización se propondrá más tarde. ¿Qué desea hacer?"
    Public Const mensaje_actualizacion_ok As String = "Los datos de la aplicación se han actualizado correctamente."
    Public Const mensaje_actualizacion_ko As String = "En estos momentos no se puede actualizar los datos de la aplicación."
    Public Const timeout_peticion As Integer = 90

    ''' <summary>
    ''' Built once from the directory part of the executing assembly's CodeBase plus dorteTro.sdf,
    ''' so the database file is expected beside the program's own assembly. That path and the
    ''' password are filled into the Data Source/Password template.
    ''' </summary>
    Public connectionString As String = String.Format(
            "Data Source={0}; Password={1}",
            System.IO.Path.Combine(
                System.IO.Path.GetDirectoryName(System.Reflection.Assembly.GetExecutingAssembly().GetName().CodeBase),
                "dorteTro.sdf"),
                "<DATABASE_PASSWORD>")
    Public Const app_compilacion As Integer = 1
    ''' <summary>
    ''' Driver and truck details for the current session. All are strings that start empty and keep
    ''' their values until they are overwritten.
    ''' </summary>
    Public id_conductor As String = ""
    Public login_conductor As String = ""
    Public clave_conductor As String = ""
    Public codigo_conductor As String = ""
    Public nombre_conductor As String = ""
    Public dni_conductor As String = ""
    Public matricula_camion As String = ""
    Public remolque_camion As String = ""
    Public codigo_terminal_camion As String = ""
    Public codigo_ruta As String = ""
    Public nombre_ruta As String = ""
    Public fecha_inicio_ruta As String = ""
    Public fecha_fin_ruta As String = ""
    Public estado_ruta As String = ""
    Public codigo_impr_ruta As String = ""
    ''' <summary>
    ''' orden_ganadero is the only integer among the route and farmer fields.
    ''' </summary>
    Public orden_ganadero As Integer = 0
    Public codigo_ganadero As String = ""
    Public nombre_ganadero As String = ""
    Public direccion_ganadero As String = ""
    Public cp_ganadero As String = ""
    Public poblacion_ganadero As String = ""
    Public provincia_ganadero As String = ""
    Public cif_ganadero As String = ""
    Public estado_ganadero As String = ""
    ''' <summary>
    ''' Collection values such as litros and temperatura are held as text, so callers must parse
    ''' them before doing arithmetic. id_recogida and id_simogan are the only integers here, and
    ''' both start at 0.
    ''' </summary>
    Public simogan_recogida As String = ""
    Public fecha_recogida As String = ""
    Public hora_recogida As String = ""
    Public litros_recogida As String = ""
    Public muestra_recogida As String = ""
    Public cisterna_recogida As String = ""
    Public estado_recogida As String = ""
    Public temperatura_recogida As String = ""
    Public id_incidencia_recogida As String = ""
    Public incidencia_recogida As String = ""
    Public imei_recogida As String = ""
    Public id_conductor_recogida As String = ""
    Public id_recogida As Integer = 0
    Public id_simogan As Integer = 0
    Public codigo_ruta_recogida As String = ""
    Public codigo_ruta_impr_recogida As String = ""
    Public codigo_muestra As String = String.Empty
    ''' <summary>
    ''' Transfer details, all held as text, starting empty.
    ''' </summary>
    Public depositos_trasvase As String = ""
    Public cisterna_trasvase As String = ""
    Public litros_trasvase As String = ""
    Public fecha_trasvase As String = ""
    Public hora_trasvase As String = ""
    Public id_conductor_trasvase As String = ""
    Public conductor_trasvase As String = ""
    Public matricula_trasvase As String = ""
    Public remolque_trasvase As String = ""
    Public codigo_ruta_trasvase As String = ""
    Public tipo_trasvase As String = ""
    Public imei_trasvase As String = ""
    Public id_incidencia_incidencias As String = ""
    Public nombre_incidencia_incidencias As String = ""

    ''' <summary>
    ''' One flag per form, all starting False. Being shared, each flag is seen by every caller until
    ''' some code changes it.
    ''' </summary>
    Public formInicioCargado As Boolean = False
    Public formRutasCargado As Boolean = False
    Public formIniciarRutasCargado As Boolean = False
    Public formRecogidasCargado As Boolean = False
    Public formRecogidasDetalleCargado As Boolean = False
    Public formTrasvaseCargado As Boolean = False
    Public formInformeCargado As Boolean = False
    Public formBandejaSalidaCargado As Boolean = False

End Module
