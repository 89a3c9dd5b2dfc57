-- Schema of the terminal's local database (dorteTro.sdf). The build makes the database from this
-- file beside dortetro.exe when there is none. Text that the forms read with CStr is never NULL.
CREATE TABLE bandeja_salida (id INTEGER PRIMARY KEY AUTOINCREMENT, variables TEXT DEFAULT '', enviado INTEGER DEFAULT 0);
CREATE TABLE semaforo (activo INTEGER DEFAULT 0, fecha TEXT DEFAULT '');
INSERT INTO semaforo (activo, fecha) VALUES (0, '');
CREATE TABLE modo_app (modo_back INTEGER DEFAULT 0);
INSERT INTO modo_app (modo_back) VALUES (0);
CREATE TABLE inicios_sesion (id INTEGER PRIMARY KEY AUTOINCREMENT, fecha TEXT DEFAULT '', login TEXT DEFAULT '', pass TEXT DEFAULT '',
  id_conductor TEXT DEFAULT '', codigo_conductor TEXT DEFAULT '', nombre_conductor TEXT DEFAULT '', dni_conductor TEXT DEFAULT '',
  matricula_camion TEXT DEFAULT '', remolque_camion TEXT DEFAULT '', codigo_terminal_camion TEXT DEFAULT '',
  nombre_comprador TEXT DEFAULT '', direccion_comprador TEXT DEFAULT '', cp_comprador TEXT DEFAULT '', localidad_comprador TEXT DEFAULT '',
  provincia_comprador TEXT DEFAULT '', telefono_comprador TEXT DEFAULT '', cif_comprador TEXT DEFAULT '', registro_comprador TEXT DEFAULT '',
  producto_trasportado TEXT DEFAULT '', imei TEXT DEFAULT '');
CREATE TABLE rutas (id INTEGER PRIMARY KEY AUTOINCREMENT, codigo TEXT DEFAULT '', nombre TEXT DEFAULT '', fecha_inicio TEXT DEFAULT '',
  fecha_fin TEXT DEFAULT '', estado INTEGER DEFAULT 0, codigo_impr TEXT DEFAULT '');
CREATE TABLE rutas_x_conductor (codigo_ruta TEXT DEFAULT '', id_conductor TEXT DEFAULT '');
CREATE TABLE ganaderos (codigo TEXT DEFAULT '', codigo_ruta TEXT DEFAULT '', orden INTEGER DEFAULT 0, nombre TEXT DEFAULT '',
  cif TEXT DEFAULT '', estado INTEGER DEFAULT 0);
CREATE TABLE recogidas (id INTEGER PRIMARY KEY AUTOINCREMENT, codigo_ruta TEXT DEFAULT '', codigo_ruta_impr TEXT DEFAULT '', codigo_ganadero TEXT DEFAULT '',
  simogan TEXT DEFAULT '', id_simogan INTEGER DEFAULT 0, estado INTEGER DEFAULT 0, fecha TEXT DEFAULT '', hora TEXT DEFAULT '',
  fecha_modificada TEXT DEFAULT '', hora_modificada TEXT DEFAULT '', litros TEXT DEFAULT '', temperatura TEXT DEFAULT '',
  muestra TEXT DEFAULT '', codigo_muestra TEXT DEFAULT '', cisterna TEXT DEFAULT '', id_incidencia TEXT DEFAULT '',
  incidencia TEXT DEFAULT '', id_conductor TEXT DEFAULT '', imei TEXT DEFAULT '');
CREATE TABLE incidencias (id TEXT DEFAULT '', nombre TEXT DEFAULT '');
CREATE TABLE trasvase (id INTEGER PRIMARY KEY AUTOINCREMENT, depositos TEXT DEFAULT '', cisterna TEXT DEFAULT '', litros TEXT DEFAULT '',
  fecha TEXT DEFAULT '', hora TEXT DEFAULT '', id_conductor TEXT DEFAULT '', conductor TEXT DEFAULT '', matricula TEXT DEFAULT '',
  remolque TEXT DEFAULT '', codigo_ruta TEXT DEFAULT '', tipo INTEGER DEFAULT 0, imei TEXT DEFAULT '');
