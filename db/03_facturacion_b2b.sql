-- Objetos del ERP para la facturación electrónica B2B (Procesos._APIFACe, Peticion_APIFACeAsync).
-- IdEstado lleva los valores de General.Enumerados.Estado_B2B: 0 Pendiente, 1 Yendo, 2 Pendiente_Adjuntos,
-- 3 Consultando_Estado, 4 Enviado, 5 Obteniendo_Factura, 6 Error, 7 Cambiando_Estado,
-- 8 Getting_Data, 9 estado final en la plataforma, 10 Pase_Estado, 11 Enviando_GestionDocumental,
-- 12 Error_Consulta. Los estados 1, 3, 5, 7 y 11 bloquean la fila mientras se trata. Las columnas
-- "bit" son enteros 0/1. La integración es la fila de ABH_Integraciones con IdAplicacion
-- 'ABHEinvoicing' (ClientId, ClientSecret, Scope, TenantId, EndPointLogin, EndPointEntorno).

-- Facturas que se envían a la plataforma. IdDocObjeto es Facturas_Cli_Cab.IdDoc. Con
-- B2BAdjuntarFactura se adjunta el PDF del Listado (filtrado por Where_Listado); con
-- B2BAdjuntarGesDocu, los documentos de la gestión documental del objeto marcados como Anexo.
CREATE TABLE FACe_Pendientes (
    IdDoc              serial PRIMARY KEY,
    IdEmpresa          int NOT NULL,
    IdDelegacion       int NOT NULL DEFAULT 0,
    Objeto             varchar(50) NOT NULL DEFAULT 'Factura',
    IdDocObjeto        int NOT NULL,
    Tipo_Factura       int NOT NULL DEFAULT 1,
    Tipo_Envio         int NOT NULL DEFAULT 2,
    EMAIL              varchar(500),
    Listado            varchar(100),
    Where_Listado      text,
    B2BAdjuntarFactura int NOT NULL DEFAULT 0,
    B2BAdjuntarGesDocu int NOT NULL DEFAULT 0,
    IdEstado           int NOT NULL DEFAULT 0,
    Enviado            int NOT NULL DEFAULT 0,
    FechaInsertUpdate  timestamp NOT NULL DEFAULT LOCALTIMESTAMP,
    FechaProcesado     timestamp
);

-- Mensajes del envío de cada fila (Guarda_ErrorFACe); Numero cuenta las repeticiones del mismo
-- IdError para la misma factura.
CREATE TABLE FACe_Pendientes_Errores (
    Id            serial PRIMARY KEY,
    IdDoc         int NOT NULL,
    Objeto        varchar(50),
    IdDocObjeto   int,
    IdEmpresa     int,
    IdDelegacion  int,
    TipoDocumento int,
    TipoEnvio     int,
    IdError       text,
    Descrip       text,
    Numero        int NOT NULL DEFAULT 1,
    Fecha_Hora    timestamp NOT NULL DEFAULT LOCALTIMESTAMP
);

-- Consulta del estado en la plataforma de las facturas ya enviadas (misma IdDoc que en
-- FACe_Pendientes), desde que la fila pasa a Pase_Estado hasta un estado final (9).
CREATE TABLE FACe_Consultar_FacturasAPI (
    IdDoc             int PRIMARY KEY REFERENCES FACe_Pendientes (IdDoc),
    IdEstado          int NOT NULL DEFAULT 10,
    NumberAPI         varchar(100),
    State             varchar(50),
    ToNetId           varchar(100),
    FechaCambioEstado timestamp,
    DescripError      text,
    FechaInsertUpdate timestamp NOT NULL DEFAULT LOCALTIMESTAMP,
    FechaProcesado    timestamp
);

-- Estados de la plataforma; EstadoFinal = 1 deja de consultarse.
CREATE TABLE FACe_Estados_B2B (
    State       varchar(50) PRIMARY KEY,
    Descrip     varchar(100) NOT NULL,
    EstadoFinal int NOT NULL DEFAULT 0
);
INSERT INTO FACe_Estados_B2B VALUES
    ('sent', 'Enviada', 0), ('registered', 'Registrada', 0),
    ('accepted', 'Aceptada', 1), ('rejected', 'Rechazada', 1), ('paid', 'Pagada', 1);

-- Al pasar a Pase_Estado la factura entra (o vuelve) a la consulta de estados.
CREATE FUNCTION FACe_Pendientes_PaseEstado() RETURNS trigger
LANGUAGE plpgsql AS $$
BEGIN
    INSERT INTO FACe_Consultar_FacturasAPI (IdDoc, IdEstado) VALUES (NEW.IdDoc, 10)
    ON CONFLICT (IdDoc) DO UPDATE SET IdEstado = 10, FechaInsertUpdate = LOCALTIMESTAMP;
    RETURN NULL;
END
$$;
CREATE TRIGGER tFACe_Pendientes_PaseEstado AFTER UPDATE OF IdEstado ON FACe_Pendientes
    FOR EACH ROW WHEN (NEW.IdEstado = 10 AND OLD.IdEstado <> 10)
    EXECUTE FUNCTION FACe_Pendientes_PaseEstado();

-- Cada fila con su factura y la integración B2B de su empresa (la propia antes que la de todas).
CREATE VIEW vFACe_Datos AS
    SELECT P.IdDoc, P.IdEmpresa, P.IdDelegacion, P.Objeto, P.IdDocObjeto, F.IdFactura,
           P.Tipo_Factura, P.Tipo_Envio, P.Tipo_Factura AS TipoDocumento, P.Tipo_Envio AS TipoEnvio,
           P.EMAIL, P.Listado, P.Where_Listado, P.B2BAdjuntarFactura, P.B2BAdjuntarGesDocu, P.IdEstado,
           I.ClientId, I.ClientSecret, I.Scope, I.TenantId, I.EndPointLogin, I.EndPointEntorno
    FROM FACe_Pendientes P
    JOIN Facturas_Cli_Cab F ON F.IdDoc = P.IdDocObjeto
    JOIN LATERAL (SELECT * FROM ABH_Integraciones A
                  WHERE A.IdAplicacion = 'ABHEinvoicing' AND A.IdEmpresa IN (-1, P.IdEmpresa)
                  ORDER BY A.IdEmpresa DESC LIMIT 1) I ON true;

-- Filas en un estado que trata el envío (Pendiente, Pendiente_Adjuntos, Enviado, Error).
CREATE VIEW vFACe_Pendientes AS
    SELECT * FROM FACe_Pendientes WHERE IdEstado IN (0, 2, 4, 6);

-- Las de vFACe_Pendientes que el servicio puede enviar: con factura e integración B2B.
CREATE VIEW vFACe_Automaticos AS
    SELECT * FROM vFACe_Datos WHERE IdEstado IN (0, 2, 4, 6);

-- Facturas enviadas cuyo estado se lee de la plataforma (Pase_Estado o Getting_Data); IdEstado
-- es el de la consulta.
CREATE VIEW vFACe_Registrar_Facturas AS
    SELECT D.IdDoc, D.IdEmpresa, D.IdDelegacion, D.Objeto, D.IdDocObjeto, D.IdFactura,
           D.Tipo_Factura, D.Tipo_Envio, D.TipoDocumento, D.TipoEnvio, D.EMAIL, D.Listado,
           D.Where_Listado, D.B2BAdjuntarFactura, D.B2BAdjuntarGesDocu, C.IdEstado,
           D.ClientId, D.ClientSecret, D.Scope, D.TenantId, D.EndPointLogin, D.EndPointEntorno
    FROM FACe_Consultar_FacturasAPI C
    JOIN vFACe_Datos D ON D.IdDoc = C.IdDoc
    WHERE C.IdEstado IN (8, 10) AND D.IdEstado = 10;

-- Número de la factura en la plataforma (serie-número) y su total.
CREATE FUNCTION funTblFACe_API_getNumber(aIdFactura int) RETURNS TABLE (Number text, TotalEuros numeric)
LANGUAGE sql STABLE AS $$
    SELECT CASE WHEN F.Serie = '' THEN F.IdFactura::text ELSE F.Serie || '-' || F.IdFactura END, F.TotalEuros
    FROM Facturas_Cli_Cab F WHERE F.IdFactura = aIdFactura ORDER BY F.IdDoc LIMIT 1
$$;

-- Documentación que se adjunta a la factura: los documentos del objeto marcados como Anexo. Ruta
-- es la de dbo.DamePathFicheros, relativa a PATHFICHEROS.
CREATE FUNCTION funTbl_FACE_getGestionDocumental(aObjeto text, aIdDocObjeto int)
RETURNS TABLE (IdDocumento int, Documento text, Ruta text, Nombre text, Observaciones text)
LANGUAGE sql STABLE AS $$
    SELECT D.Id, D.Documento, dbo.DamePathFicheros(D.Documento), D.Nombre, D.Observaciones
    FROM Documentos_CEESI D
    WHERE D.Objeto = aObjeto AND D.IdDocObjeto = aIdDocObjeto AND D.Anexo <> 0
    ORDER BY D.Id
$$;

-- JSON de la factura que se crea en la plataforma (Number y Total, con su cliente), el del
-- cliente y el completo (factura, cliente y emisor). Sólo facturas de cliente (FacturaCliente = 1).
CREATE FUNCTION pFACe_APIestableceFactura_JSON(IdFactura int, IdCliente_API_B2Brouter text, FacturaCliente int,
    OUT JSON_Factura text, OUT JSON_Cliente text, OUT JSON_Completo text, OUT ErrorSalida text)
LANGUAGE plpgsql AS $$
DECLARE
    lFactura Facturas_Cli_Cab;
    lNumero text;
    lCliente json;
    lJson json;
BEGIN
    IF FacturaCliente <> 1 THEN
        RAISE EXCEPTION 'pFACe_APIestableceFactura_JSON: sólo se envían facturas de cliente';
    END IF;
    SELECT * INTO lFactura FROM Facturas_Cli_Cab F WHERE F.IdFactura = $1 ORDER BY F.IdDoc LIMIT 1;
    IF NOT FOUND THEN
        RAISE EXCEPTION 'pFACe_APIestableceFactura_JSON: no existe la factura %', $1;
    END IF;
    SELECT N.Number INTO lNumero FROM funTblFACe_API_getNumber($1) N;
    lCliente := json_build_object('Id', coalesce(nullif($2, ''), lFactura.IdCliente),
                                  'Name', lFactura.Cliente, 'TaxId', lFactura.NIFCliente);
    lJson := json_build_object('Number', lNumero, 'Date', to_char(lFactura.Fecha, 'YYYY-MM-DD'),
                               'Currency', 'EUR', 'TaxableBase', lFactura.BaseImponible,
                               'TaxRate', lFactura.PorcIVA, 'TaxAmount', lFactura.CuotaIVA,
                               'Total', lFactura.TotalEuros, 'Client', lCliente);
    JSON_Factura := lJson::text;
    JSON_Cliente := lCliente::text;
    JSON_Completo := json_build_object('Factura', lJson, 'Emisor',
        (SELECT json_build_object('TaxId', E.NIF, 'Name', E.Nombre) FROM Empresas E WHERE E.IdEmpresa = lFactura.IdEmpresa))::text;
    ErrorSalida := '';
END
$$;

-- Desbloquea las filas que se quedaron a medias (más de 2 minutos en un estado de bloqueo):
-- vuelven al estado desde el que se trataban.
CREATE FUNCTION pFACE_SRV_desbloquear() RETURNS void
LANGUAGE sql AS $$
    UPDATE FACe_Pendientes SET IdEstado = IdEstado - 1
    WHERE IdEstado IN (1, 3, 5, 7) AND FechaProcesado < LOCALTIMESTAMP - interval '2 minutes';
    UPDATE FACe_Consultar_FacturasAPI SET IdEstado = 8
    WHERE IdEstado = 11 AND FechaProcesado < LOCALTIMESTAMP - interval '2 minutes';
$$;

-- Guarda lo que la plataforma dice de la factura: su número, estado, registro y fecha del estado.
CREATE FUNCTION pFACE_SRV_actualizarEstado(IdFactura int, NumberAPI text, State text, ToNetId text, FechaCambioEstado text)
RETURNS void
LANGUAGE sql AS $$
    UPDATE FACe_Consultar_FacturasAPI C
    SET NumberAPI = $2, State = $3, ToNetId = nullif($4, ''), FechaCambioEstado = nullif($5, '')::timestamp
    FROM FACe_Pendientes P JOIN Facturas_Cli_Cab F ON F.IdDoc = P.IdDocObjeto
    WHERE P.IdDoc = C.IdDoc AND F.IdFactura = $1;
$$;

-- Mensaje del envío de una fila de FACe_Pendientes.
CREATE FUNCTION pFACe_enviosPendientes_errores(IdDoc int, IdError text, DescripError text) RETURNS void
LANGUAGE sql AS $$
    INSERT INTO FACe_Pendientes_Errores (IdDoc, Objeto, IdDocObjeto, IdEmpresa, IdDelegacion, TipoDocumento, TipoEnvio, IdError, Descrip, Numero)
    SELECT P.IdDoc, P.Objeto, P.IdDocObjeto, P.IdEmpresa, P.IdDelegacion, P.Tipo_Factura, P.Tipo_Envio, $2, $3,
           (SELECT count(*) + 1 FROM FACe_Pendientes_Errores E WHERE E.IdDoc = P.IdDoc AND E.IdError = $2)
    FROM FACe_Pendientes P WHERE P.IdDoc = $1;
$$;

-- Mensaje de la consulta de estado de una factura enviada.
CREATE FUNCTION pFACe_consultarFacturas_errores(IdDoc int, IdError text, DescripError text) RETURNS void
LANGUAGE sql AS $$
    UPDATE FACe_Consultar_FacturasAPI SET DescripError = $2 || ': ' || $3 WHERE IdDoc = $1;
$$;
