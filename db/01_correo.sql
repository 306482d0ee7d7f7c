-- Objetos del ERP para el envío de documentos por correo y de facturas electrónicas en XML
-- (Procesos._MandaEmail, ValidarEnvioMail, EnviarMail, GuardaError). Las columnas "bit" son
-- enteros 0/1.

-- Configuración: un valor por parámetro (PATHFICHEROS, PATHLISTADOS, SERVIDOR_CORREO...).
CREATE TABLE CEESI_Configuracion (
    Parametro varchar(100) PRIMARY KEY,
    Valor     text
);

-- Listados: fichero del informe (.rpt o .repx), relativo a PATHLISTADOS.
CREATE TABLE CEESI_Listados (
    Listado varchar(100) PRIMARY KEY,
    Fichero varchar(500)
);

CREATE TABLE Empresas (
    IdEmpresa   int PRIMARY KEY,
    Nombre      varchar(100) NOT NULL,
    NIF         varchar(20),
    Certificado varchar(255)   -- nombre común del certificado de firma
);

CREATE TABLE Delegaciones (
    IdDelegacion int PRIMARY KEY,
    IdEmpresa    int NOT NULL,
    Descrip      varchar(100)
);

CREATE TABLE Empleados_Datos (
    IdDoc      serial PRIMARY KEY,
    IdEmpleado int NOT NULL UNIQUE,
    Nombre     varchar(100)
);

-- Cuenta de correo de cada empleado; PasswordCorreo va cifrada (LORNEVANCifrado, con la clave
-- del IdDoc del empleado).
CREATE TABLE Envios_Mail_Empleados (
    IdEmpleado     int PRIMARY KEY,
    ServidorCorreo varchar(255),
    UsuarioCorreo  varchar(255),
    PasswordCorreo text,
    CuentaCorreo   varchar(255),
    TipoSSL        int NOT NULL DEFAULT 0
);

-- Tipos de conexión SMTP con su puerto por defecto (SendMail2: 0 normal, 1 STARTTLS,
-- 2 TLS implícito, 3 sin autenticación).
CREATE TABLE Envios_SMTP_Tipos (
    IdTipo        int PRIMARY KEY,
    Descrip       varchar(50) NOT NULL,
    PuertoDefecto int NOT NULL
);
INSERT INTO Envios_SMTP_Tipos VALUES
    (0, 'Con autenticación', 25), (1, 'STARTTLS', 587), (2, 'TLS implícito', 465), (3, 'Sin autenticación', 25);

-- Integraciones OAuth2 (correo por la API del ERP) y de facturación B2B.
CREATE TABLE ABH_Integraciones (
    Id              serial PRIMARY KEY,
    IdAplicacion    varchar(50) NOT NULL,
    IdEmpresa       int NOT NULL DEFAULT -1,   -- -1: todas las empresas
    ClientId        varchar(255),
    ClientSecret    varchar(255),
    Scope           varchar(255),
    TenantId        varchar(255),
    EndPointLogin   varchar(500),
    EndPointEntorno varchar(500),
    UsuarioAPI      varchar(255),
    PasswordAPI     varchar(255)
);

-- Documentos de los objetos que se envían.
CREATE TABLE Facturas_Cli_Cab (
    IdDoc         serial PRIMARY KEY,
    IdFactura     int NOT NULL,
    IdEmpresa     int NOT NULL,
    Serie         varchar(10) NOT NULL DEFAULT '',
    Fecha         date NOT NULL DEFAULT CURRENT_DATE,
    IdCliente     varchar(15),
    Cliente       varchar(100),
    NIFCliente    varchar(20),
    BaseImponible numeric(18,2) NOT NULL DEFAULT 0,
    PorcIVA       numeric(5,2) NOT NULL DEFAULT 21,
    CuotaIVA      numeric(18,2) GENERATED ALWAYS AS (round(BaseImponible * PorcIVA / 100, 2)) STORED,
    TotalEuros    numeric(18,2) GENERATED ALWAYS AS (BaseImponible + round(BaseImponible * PorcIVA / 100, 2)) STORED,
    Deudor        int NOT NULL DEFAULT 0
);
CREATE TABLE Albaranes_Cli_Cab     (IdDoc serial PRIMARY KEY, IdAlbaran  int NOT NULL, IdEmpresa int NOT NULL);
CREATE TABLE Partes                (IdDoc serial PRIMARY KEY, IdParte    int NOT NULL, IdEmpresa int NOT NULL);
CREATE TABLE Pedidos_Cli_Cabecera  (IdDoc serial PRIMARY KEY, IdPedido   int NOT NULL, IdEmpresa int NOT NULL);
CREATE TABLE Pedidos_Prov_Cabecera (IdDoc serial PRIMARY KEY, IdPedido   int NOT NULL, IdEmpresa int NOT NULL);
CREATE TABLE Contratos             (IdDoc serial PRIMARY KEY, IdContrato int NOT NULL, IdEmpresa int NOT NULL);

-- Gestión documental. Documento es el nombre del fichero ("Id_Nombre.ext"), que
-- dbo.DamePathFicheros sitúa bajo PATHFICHEROS, o una ruta relativa con carpeta. Anexo <> 0: se
-- adjunta a los envíos del mismo objeto (vEnvios_Mail_Pendientes_Anexos).
CREATE TABLE Documentos_CEESI (
    Id              serial PRIMARY KEY,
    Objeto          varchar(50) NOT NULL,
    IdDocObjeto     int NOT NULL,
    IdClasificacion int,
    Origen          varchar(20),
    TipoDocumento   int,
    TipoEnvio       int,
    Nombre          varchar(255),
    Documento       varchar(500),
    Observaciones   varchar(255),
    Anexo           int NOT NULL DEFAULT 0,
    Fecha           timestamp NOT NULL DEFAULT LOCALTIMESTAMP
);

-- Envíos pendientes. Tipo_Factura: 1 PDF del listado, 2 XML firmado (XAdES), otro XML sin
-- firmar. Tipo_Envio: 1 firma el PDF; con XML, 0 y 2 se envían (EnviaXML) y 1 y 3 se copian a
-- DIRECTORIO_EFACTURA.
CREATE TABLE Envios_Mail_Pendientes (
    IdDoc                      serial PRIMARY KEY,
    IdEmpresa                  int NOT NULL,
    IdDelegacion               int NOT NULL,
    Objeto                     varchar(50) NOT NULL,
    IdDocObjeto                int NOT NULL,
    Tipo_Factura               int NOT NULL,
    Tipo_Envio                 int NOT NULL,
    IdClasificacion            int,
    Descrip                    varchar(255),
    IdEmpleado                 int NOT NULL DEFAULT 0,
    EMAIL                      varchar(500),
    Email_CC                   varchar(500),
    Email_CCO                  varchar(500),
    TextoCab                   text,
    TextoEntrada               text,
    TextoPie                   text,
    TextoFirma                 text,
    TextoCorporativo           text,
    Listado                    varchar(100),
    WHEREList                  text,
    IdInforme                  int,
    ParametrosInforme          text,
    NoGenerarDocumento         int NOT NULL DEFAULT 0,
    IncorporarTextoCorporativo int NOT NULL DEFAULT 0,
    IncorporarTextosDetallados int NOT NULL DEFAULT 0,
    Enviado                    int NOT NULL DEFAULT 0,
    Fecha                      timestamp NOT NULL DEFAULT LOCALTIMESTAMP
);

-- Errores por documento (GuardaError con fila) y de configuración (sin fila).
CREATE TABLE Envios_Mail_Pendientes_Errores (
    Id            serial PRIMARY KEY,
    Objeto        varchar(50),
    IdDocObjeto   int,
    IdEmpresa     int,
    IdDelegacion  int,
    TipoDocumento int,
    TipoEnvio     int,
    IdError       text,
    Descrip       text,
    Numero        int NOT NULL DEFAULT 1,
    Fecha_Hora    timestamp
);
CREATE TABLE Envios_Mail_Errores_Configuracion (
    Id           serial PRIMARY KEY,
    Objeto       varchar(50),
    IdEmpresa    int,
    IdDelegacion int,
    IdError      text,
    Descrip      text,
    Numero       int NOT NULL DEFAULT 1,
    Fecha_Hora   timestamp
);

-- Objetos que se envían por EnviarMail (documento del objeto o .eml), no por listado ni XML.
CREATE TABLE Envios_Mail_Objetos (
    Objeto     varchar(50) PRIMARY KEY,
    TipoEnvio  int NOT NULL DEFAULT 0,
    Activo     int NOT NULL DEFAULT 1
);

CREATE VIEW vEnvios_Mail_Objetos_TipoEnvio AS
    SELECT Objeto, TipoEnvio FROM Envios_Mail_Objetos WHERE Activo <> 0;

-- Envíos aún no enviados, con todo lo que leen _MandaEmail, ValidarEnvioMail, EnviarMail y
-- GuardaError.
CREATE VIEW vEnvios_Mail_Automatico AS
    SELECT IdDoc, IdEmpresa, IdDelegacion, Objeto, IdDocObjeto, Tipo_Factura, Tipo_Envio,
           IdClasificacion, Descrip, IdEmpleado, EMAIL, Email_CC, Email_CCO,
           TextoCab, TextoEntrada, TextoPie, TextoFirma, TextoCorporativo,
           Listado, WHEREList, IdInforme, ParametrosInforme,
           NoGenerarDocumento, IncorporarTextoCorporativo, IncorporarTextosDetallados
    FROM Envios_Mail_Pendientes
    WHERE Enviado = 0;

-- Anexos de cada envío: los documentos marcados como Anexo del mismo objeto.
CREATE VIEW vEnvios_Mail_Pendientes_Anexos AS
    SELECT P.IdDoc AS IdEnvio, D.Id AS IdDocumento, D.Documento, D.Nombre, D.Observaciones
    FROM Envios_Mail_Pendientes P
    JOIN Documentos_CEESI D ON D.Objeto = P.Objeto AND D.IdDocObjeto = P.IdDocObjeto
    WHERE D.Anexo <> 0;

CREATE VIEW vEmpresa_Certificados AS
    SELECT IdEmpresa, Certificado FROM Empresas WHERE Certificado IS NOT NULL;

-- PATHFICHEROS sin separador final (dbo.DamePathFicheros empieza por "\").
CREATE FUNCTION DamePathFicherosBase() RETURNS text
LANGUAGE sql STABLE AS $$
    SELECT rtrim(Valor, '\/') FROM CEESI_Configuracion WHERE Parametro = 'PATHFICHEROS'
$$;

-- Ruta completa del último .eml guardado para un objeto.
CREATE FUNCTION getFicheroEML(aTabla text, aIdDoc int) RETURNS TABLE (Documento text)
LANGUAGE sql STABLE AS $$
    SELECT DamePathFicherosBase() || dbo.DamePathFicheros(D.Documento)
    FROM Documentos_CEESI D
    WHERE D.Objeto = $1 AND D.IdDocObjeto = $2 AND lower(D.Documento) LIKE '%.eml'
    ORDER BY D.Id DESC LIMIT 1
$$;

-- Registra en la gestión documental el documento que se va a generar y devuelve su Id y las
-- rutas completas del documento y de la copia .eml del correo, bajo PATHFICHEROS en la carpeta
-- de su número: "<PATHFICHEROS>\00\00\00\00\<Id>_<Nombre>.<ext>". La extensión va por
-- TipoDocumento: 1 .pdf, 2 .xsig (XML firmado), otro .xml.
CREATE FUNCTION pGenerar_Documento_Mail(
    Objeto text, IdDocObjeto int, Origen text, IdClasificacion int, Nombre text,
    TipoDocumento int, TipoEnvio int,
    OUT NombreFichero text, OUT NombreFichero_Mail text, OUT Error text, OUT Id int)
LANGUAGE plpgsql AS $$
DECLARE
    lPath text := DamePathFicherosBase();
    lExt text := CASE TipoDocumento WHEN 1 THEN '.pdf' WHEN 2 THEN '.xsig' ELSE '.xml' END;
    lId int;
    lStem text;
BEGIN
    IF coalesce(lPath, '') = '' THEN
        RAISE EXCEPTION 'pGenerar_Documento_Mail: parámetro PATHFICHEROS no configurado';
    END IF;
    INSERT INTO Documentos_CEESI (Objeto, IdDocObjeto, Origen, IdClasificacion, Nombre, TipoDocumento, TipoEnvio)
    VALUES (Objeto, IdDocObjeto, Origen, IdClasificacion, Nombre, TipoDocumento, TipoEnvio)
    RETURNING Documentos_CEESI.Id INTO lId;
    lStem := lId || '_' || regexp_replace(coalesce(nullif(Nombre, ''), Objeto), '[\\/:*?"<>|]', '', 'g');
    UPDATE Documentos_CEESI D
    SET Documento = lStem || lExt
    WHERE D.Id = lId
    RETURNING lPath || dbo.DamePathFicheros(D.Documento) INTO NombreFichero;
    NombreFichero_Mail := lPath || dbo.DamePathFicheros(lStem || '.eml');
    Error := '';
    Id := lId;
END
$$;

-- Registra el .eml de un objeto que se envía sin generar documento y devuelve su ruta completa
-- (como pGenerar_Documento_Mail); getFicheroEML lo encuentra en los envíos siguientes.
CREATE FUNCTION pGenera_eml(Objeto text, IdDocObjeto int, TipoFactura int, TipoEnvio int,
    OUT NombreEML text, OUT MsgError text)
LANGUAGE plpgsql AS $$
DECLARE
    lPath text := DamePathFicherosBase();
    lId int;
BEGIN
    IF coalesce(lPath, '') = '' THEN
        RAISE EXCEPTION 'pGenera_eml: parámetro PATHFICHEROS no configurado';
    END IF;
    INSERT INTO Documentos_CEESI (Objeto, IdDocObjeto, Origen, Nombre, TipoDocumento, TipoEnvio)
    VALUES (Objeto, IdDocObjeto, 'Correo', 'Correo', TipoFactura, TipoEnvio)
    RETURNING Documentos_CEESI.Id INTO lId;
    UPDATE Documentos_CEESI D SET Documento = lId || '_Correo.eml' WHERE D.Id = lId
    RETURNING lPath || dbo.DamePathFicheros(D.Documento) INTO NombreEML;
    MsgError := '';
END
$$;

-- Líneas (columna Linea, en orden) del XML de la factura del envío aIdDoc, al estilo Facturae.
CREATE FUNCTION pPreparar_Generacion_XML(aIdDoc int) RETURNS TABLE (Linea text)
LANGUAGE sql STABLE AS $$
    SELECT l.Linea
    FROM Envios_Mail_Pendientes P
    JOIN Facturas_Cli_Cab F ON F.IdDoc = P.IdDocObjeto
    LEFT JOIN Empresas E ON E.IdEmpresa = F.IdEmpresa
    CROSS JOIN LATERAL unnest(ARRAY[
        '<?xml version="1.0" encoding="UTF-8"?>',
        '<fe:Facturae xmlns:fe="http://www.facturae.gob.es/formato/Versiones/Facturaev3_2_2.xml" xmlns:ds="http://www.w3.org/2000/09/xmldsig#">',
        '<FileHeader><SchemaVersion>3.2.2</SchemaVersion><Modality>I</Modality><InvoiceIssuerType>EM</InvoiceIssuerType></FileHeader>',
        '<Parties>',
        '<SellerParty>' || xmlelement(name "TaxIdentificationNumber", E.NIF) || xmlelement(name "Name", E.Nombre) || '</SellerParty>',
        '<BuyerParty>' || xmlelement(name "TaxIdentificationNumber", F.NIFCliente) || xmlelement(name "Name", F.Cliente) || '</BuyerParty>',
        '</Parties>',
        '<Invoices><Invoice>',
        '<InvoiceHeader>' || xmlelement(name "InvoiceNumber", F.IdFactura) || xmlelement(name "InvoiceSeriesCode", F.Serie) || '</InvoiceHeader>',
        '<InvoiceIssueData>' || xmlelement(name "IssueDate", to_char(F.Fecha, 'YYYY-MM-DD')) || '<InvoiceCurrencyCode>EUR</InvoiceCurrencyCode></InvoiceIssueData>',
        '<TaxesOutputs><Tax>' || xmlelement(name "TaxRate", F.PorcIVA) || xmlelement(name "TaxableBase", F.BaseImponible) || xmlelement(name "TaxAmount", F.CuotaIVA) || '</Tax></TaxesOutputs>',
        '<InvoiceTotals>' || xmlelement(name "TotalGrossAmount", F.BaseImponible) || xmlelement(name "TotalTaxOutputs", F.CuotaIVA) || xmlelement(name "InvoiceTotal", F.TotalEuros) || '</InvoiceTotals>',
        '</Invoice></Invoices>',
        '</fe:Facturae>'
    ]) WITH ORDINALITY AS l(Linea, Orden)
    WHERE P.IdDoc = $1
    ORDER BY l.Orden
$$;

-- Comprobación previa del ciclo de correo (SrvImprimir._ejecutaAccionesEFactura). En el ERP da
-- de alta los envíos de los objetos configurados; aquí los envíos pendientes se insertan tal
-- cual, así que no hay nada que comprobar.
CREATE FUNCTION pObjetos_Envios_Electronicos_Comprobar() RETURNS void
LANGUAGE sql AS 'SELECT';
