// Stand-in for the company's web service (act.v3.php): a small HTTP service on 127.0.0.1 that
// answers the terminal's GET requests in XML under <datos>, worked out from its own data file.
// Usage: service.exe PORT [DATA_FILE] [LOG_FILE]; every outbox row it receives is appended to the log.
using System;
using System.IO;
using System.Linq;
using System.Net;
using System.Security.Cryptography;
using System.Text;
using System.Xml.Linq;

class Program
{
    static XElement data;
    static string logFile;

    static void Main(string[] args)
    {
        string here = AppDomain.CurrentDomain.BaseDirectory;
        string dataFile = args.Length > 1 ? args[1] : Path.Combine(here, "datos.xml");
        logFile = args.Length > 2 ? args[2] : "peticiones.log";
        var listener = new HttpListener();
        listener.Prefixes.Add("http://127.0.0.1:" + int.Parse(args[0]) + "/");
        listener.Start();
        Console.WriteLine("Service stand-in on http://127.0.0.1:" + args[0] + "/, data " + dataFile + ", log " + logFile);
        while (true)
        {
            var context = listener.GetContext();
            string answer;
            try
            {
                data = XElement.Load(dataFile);
                // A repeated parameter takes its last value, as PHP, which the company's service runs on, reads it.
                var query = new System.Collections.Specialized.NameValueCollection();
                foreach (string key in context.Request.QueryString) query[key] = context.Request.QueryString.GetValues(key).Last();
                answer = Answer(query, context.Request.Url.Query).ToString();
            }
            catch (Exception ex)
            {
                answer = Datos("KO", new XElement("mensaje", ex.Message)).ToString();
            }
            var bytes = Encoding.UTF8.GetBytes("<?xml version=\"1.0\" encoding=\"utf-8\"?>" + answer);
            context.Response.ContentType = "text/xml; charset=utf-8";
            context.Response.OutputStream.Write(bytes, 0, bytes.Length);
            context.Response.Close();
        }
    }

    static XElement Datos(string respuesta, params object[] content)
    {
        return new XElement("datos", new XElement("respuesta", respuesta), content);
    }

    static string Md5(string text)
    {
        using (var md5 = MD5.Create())
            return string.Concat(md5.ComputeHash(Encoding.UTF8.GetBytes(text)).Select(b => b.ToString("x2")));
    }

    static XElement Driver(string login, string clave)
    {
        return data.Element("conductores").Elements("conductor")
            .FirstOrDefault(c => (string)c.Attribute("login") == login && Md5((string)c.Attribute("password")) == clave);
    }

    static XElement Answer(System.Collections.Specialized.NameValueCollection q, string query)
    {
        switch (q["accion"])
        {
            case "login":
                var driver = Driver(q["login"], q["clave"]);
                if (driver == null) return Datos("KO", new XElement("mensaje", "Usuario o contraseña incorrectos."));
                return Datos("OK", new XElement("actualizar", 0), Session(driver),
                    new XElement("rutas", driver.Elements("ruta").Select(r => new XElement("ruta", new XElement("codigo", (string)r.Attribute("codigo"))))));
            case "actualizacion":
                driver = data.Element("conductores").Elements("conductor").FirstOrDefault(c => (string)c.Attribute("id") == q["id_conductor"]);
                if (driver == null) return Datos("KO", new XElement("mensaje", "Conductor desconocido."));
                return Datos("OK", Session(driver), new XElement("sqls", new XElement("sql", string.Join("||", Refill(driver, q["imei"])))));
        }
        File.AppendAllText(logFile, DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss") + " " + Uri.UnescapeDataString(query) + Environment.NewLine);
        string respuesta = "OK";
        if (q["accion"] == "actualizacion_manual") respuesta = "ACTUALIZACION";
        if (q["accion"] == "check_actualizacion" && Driver(q["login"], q["clave"]) == null) respuesta = "AUTENTICACION";
        return Datos(respuesta, new XElement("id_bandeja_salida", q["id_bandeja_salida"]));
    }

    /// <summary>The driver, truck, buyer and product parts of a login or update answer.</summary>
    static object[] Session(XElement driver)
    {
        var truck = driver.Element("camion");
        return new object[] {
            new XElement("conductor", new[] { "id", "codigo", "nombre", "dni" }.Select(n => new XElement(n, (string)driver.Attribute(n)))),
            new XElement("camion", new[] { "matricula", "remolque", "codigo_terminal" }.Select(n => new XElement(n, (string)truck.Attribute(n)))),
            new XElement("comprador", data.Element("comprador").Attributes().Select(a => new XElement(a.Name, a.Value))),
            new XElement("producto_transportado", (string)data.Element("producto_transportado")) };
    }

    static string Sql(string value) { return "'" + (value ?? "").Replace("'", "''") + "'"; }

    static string Insert(string table, params string[] columnsAndValues)
    {
        var columns = columnsAndValues.Where((x, i) => i % 2 == 0);
        var values = columnsAndValues.Where((x, i) => i % 2 == 1).Select(Sql);
        return "insert into " + table + " (" + string.Join(", ", columns) + ") values (" + string.Join(", ", values) + ")";
    }

    /// <summary>The statements that refill the terminal's tables for the driver, after the terminal emptied them.</summary>
    static string[] Refill(XElement driver, string imei)
    {
        var sqls = new System.Collections.Generic.List<string>();
        string id = (string)driver.Attribute("id");
        foreach (var code in driver.Elements("ruta").Select(r => (string)r.Attribute("codigo")))
        {
            var route = data.Element("rutas").Elements("ruta").First(r => (string)r.Attribute("codigo") == code);
            string print = (string)route.Attribute("codigo_impr");
            sqls.Add(Insert("rutas", "codigo", code, "nombre", (string)route.Attribute("nombre"), "codigo_impr", print, "estado", "0"));
            sqls.Add(Insert("rutas_x_conductor", "codigo_ruta", code, "id_conductor", id));
            int orden = 0;
            foreach (var farm in route.Elements("ganadero"))
            {
                string farmCode = (string)farm.Attribute("codigo");
                sqls.Add(Insert("ganaderos", "codigo", farmCode, "codigo_ruta", code, "orden", (++orden).ToString(),
                    "nombre", (string)farm.Attribute("nombre"), "cif", (string)farm.Attribute("cif"), "estado", "0"));
                foreach (var pickup in farm.Elements("recogida"))
                    sqls.Add(Insert("recogidas", "codigo_ruta", code, "codigo_ruta_impr", (string)pickup.Attribute("codigo_ruta_impr") ?? print,
                        "codigo_ganadero", farmCode, "simogan", (string)pickup.Attribute("simogan"), "id_simogan", (string)pickup.Attribute("id_simogan"),
                        "estado", "0", "id_incidencia", "1"));
            }
        }
        foreach (var incidence in data.Element("incidencias").Elements("incidencia"))
            sqls.Add(Insert("incidencias", "id", (string)incidence.Attribute("id"), "nombre", (string)incidence.Attribute("nombre")));
        var truck = driver.Element("camion");
        var buyer = data.Element("comprador");
        sqls.Add(Insert("inicios_sesion", "fecha", DateTime.Now.ToString("dd/MM/yyyy"), "login", (string)driver.Attribute("login"),
            "pass", Md5((string)driver.Attribute("password")), "id_conductor", id, "codigo_conductor", (string)driver.Attribute("codigo"),
            "nombre_conductor", (string)driver.Attribute("nombre"), "dni_conductor", (string)driver.Attribute("dni"),
            "matricula_camion", (string)truck.Attribute("matricula"), "remolque_camion", (string)truck.Attribute("remolque"),
            "codigo_terminal_camion", (string)truck.Attribute("codigo_terminal"), "nombre_comprador", (string)buyer.Attribute("nombre"),
            "direccion_comprador", (string)buyer.Attribute("direccion"), "cp_comprador", (string)buyer.Attribute("cp"),
            "localidad_comprador", (string)buyer.Attribute("localidad"), "provincia_comprador", (string)buyer.Attribute("provincia"),
            "telefono_comprador", (string)buyer.Attribute("telefono"), "cif_comprador", (string)buyer.Attribute("cif"),
            "registro_comprador", (string)buyer.Attribute("registro"), "producto_trasportado", (string)data.Element("producto_transportado"),
            "imei", imei));
        return sqls.ToArray();
    }
}
