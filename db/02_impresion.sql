-- Cola de impresión del servicio (SrvImprimir._ejecutaAccionesImpresion): cada fila activa, por prioridad,
-- ejecuta su PreEjecucion, decide con su Comprobacion, imprime su Informe (Crystal) con cWhere en Impresora
-- Copias veces y ejecuta su PostEjecucion. Los campos bit van como enteros 0/1.
CREATE TABLE Ahora_Servicio_Impresion (
    IdListado     integer PRIMARY KEY,
    Objeto        varchar(50),
    Informe       varchar(255),
    cWhere        varchar(2000),
    Impresora     varchar(255),
    Copias        integer NOT NULL DEFAULT 1,
    PreEjecucion  text,
    Comprobacion  text,
    PostEjecucion text,
    Activo        integer NOT NULL DEFAULT 1,
    Prioridad     integer NOT NULL DEFAULT 0
);
