-- Motor2 (origination engine over RenveRex) and CausacionMX (the accrual by promoter): the demo company's
-- rows that their purposes read. Tables and procedures are in db/009_RenveRex.sql (their lowest user is
-- RenveRex); CausacionMX's rows are here too, as db/004_CausacionMX.sql would load before those tables.

-- The company as a legal person (IUEmpresa), an adviser and two applicants.
INSERT INTO "Personas" ("IdKatios", "TDoc", "NDoc", "Nombres", "Apellidos", "Celular", "Email", "TipoPersona", "Calificacion") VALUES
    ('DEMO', '3', '900000001', 'Empresa Demo S.A.S.', '', '6015550100', 'contacto@empresademo.example', 'JURIDICA', NULL),
    ('DEMO', '1', '79000001', 'Carlos', 'Rojas Mejia', '3005550101', 'carlos.rojas@empresademo.example', 'NATURAL', NULL),
    ('DEMO', '1', '80123456', 'Ana Maria', 'Perez Gomez', '3005550102', 'ana.perez@correo.example', 'NATURAL', '620'),
    ('DEMO', '1', '52987654', 'Luisa', 'Martinez Ortiz', '3005550103', 'luisa.martinez@correo.example', 'NATURAL', '480')
ON CONFLICT DO NOTHING;
INSERT INTO "PJGeneral" ("IdKatios", "TDoc", "NDoc", "TipoEntidad", "TdocRL", "NdocRL") VALUES
    ('DEMO', '3', '900000001', 'PRIVADA', '1', '79000001')
ON CONFLICT DO NOTHING;
INSERT INTO "PNGeneral" ("IdKatios", "TDoc", "NDoc", "PERNombres", "PERApellidos", "PERFechaNacimiento", "PERSexo", "PEREstadoCivil") VALUES
    ('DEMO', '1', '79000001', 'Carlos', 'Rojas Mejia', '1970-08-20', '1', 'CASADO'),
    ('DEMO', '1', '80123456', 'Ana Maria', 'Perez Gomez', '1985-03-15', '2', 'SOLTERO'),
    ('DEMO', '1', '52987654', 'Luisa', 'Martinez Ortiz', '1968-11-02', '2', 'CASADO')
ON CONFLICT DO NOTHING;

-- Payroll payers: the National Police (public sector, payroll kind 1) and a private employer.
INSERT INTO "PagaduriaVF" ("IdKatios", "CodigoPag", "CodigoPropio", "NDoc", "Nombre", "sector", "Escalafon", "productos") VALUES
    ('DEMO', 6268, '6268', '899999001', 'Policia Nacional', 1, 1, 'LIBRANZA'),
    ('DEMO', 9001, '9001', '900555001', 'Comercializadora Andina S.A.', 2, 0, 'LIBRANZA')
ON CONFLICT DO NOTHING;

-- Work contracts: Ana Maria is a patrol officer of the police since 2021; Luisa works for the
-- private employer since 2012.
INSERT INTO "PContratos" ("IdKatios", "TDoc", "NDoc", "PCNDocEmpresa", "PCTipoContrato", "PCEscalafonNivel1", "PCEscalafonNivel2",
    "PCFechaIngreso", "PCTotalIngresos") VALUES
    ('DEMO', '1', '80123456', '899999001', '2', 'NIVEL EJECUTIVO', 'PATRULLERO (PAT)', '2021-02-01', 3500000),
    ('DEMO', '1', '52987654', '900555001', '1', '', '', '2012-06-01', 4200000)
ON CONFLICT DO NOTHING;

-- The payroll-loan product holds no extra captures (getAdicionalesxFondo reads ADICIONALES).
UPDATE "ProductosxFondo" SET "ADICIONALES" = '<ADICIONALES/>' WHERE "IdKatios" = 'DEMO' AND "Nombre" = 'LIBRANZA' AND "ADICIONALES" IS NULL;

-- Applications at the engine's phases: 910001 after radication (the payroll payer's rules),
-- 910002 before it (the bureau's check and its PDF); 910003 waits for its documents, a sub-state
-- the engine has no phase for.
INSERT INTO "SolicitudesxFondo" ("IdKatios", "IdSolicitud", "Fecha", "Dias", "Valor", "Plazo", "ValorCuota", "Interes", "Producto",
    "TDoc", "NDoc", "Descripcion", "PGCodigo", "OFCodigo", "Solidarios") VALUES
    ('DEMO', '910001', '2025-01-10 09:30', 0, 20000000, 80, 520000, 2.1, 'LIBRANZA', '1', '80123456', 'Libranza Ana Maria Perez', 6268, 1,
     '<SOLIDARIOS><Row><TipoDoc>1</TipoDoc><Documento>80123456</Documento><Tipo>Titular</Tipo></Row></SOLIDARIOS>'),
    ('DEMO', '910002', '2025-01-12 11:00', 0, 500000, 6, 95000, 2.1, 'LIBRANZA', '1', '52987654', 'Libranza Luisa Martinez', 9001, 1,
     '<SOLIDARIOS><Row><TipoDoc>1</TipoDoc><Documento>52987654</Documento><Tipo>Titular</Tipo></Row></SOLIDARIOS>'),
    ('DEMO', '910003', '2025-01-13 15:00', 0, 3000000, 36, 120000, 2.1, 'LIBRANZA', '1', '52987654', 'Libranza Luisa Martinez', 9001, 1,
     '<SOLIDARIOS><Row><TipoDoc>1</TipoDoc><Documento>52987654</Documento><Tipo>Titular</Tipo></Row></SOLIDARIOS>')
ON CONFLICT DO NOTHING;
INSERT INTO "TProcesos" ("IDKatios", "IDProceso", "Ctivo", "Estado", "SubEstado", "EstadoGeneral", "FechaHoraCreacion", "TDoc", "NDoc") VALUES
    ('DEMO', 'SOLICITUDES', '910001', 'Activo', 'PostRadicacion', 'PROCESO', '2025-01-10 09:30', '1', '79000001'),
    ('DEMO', 'SOLICITUDES', '910002', 'Activo', 'Prevalidacion', 'PROCESO', '2025-01-12 11:00', '1', '79000001'),
    ('DEMO', 'SOLICITUDES', '910003', 'Activo', 'Digitalizacion', 'PROCESO', '2025-01-13 15:00', '1', '79000001')
ON CONFLICT DO NOTHING;

-- The origination flow of applications: a radicated application enters the engine at
-- Prevalidacion; from each phase the engine moves it on, to the committee or to rejection.
INSERT INTO "TRX" ("IdKatios", "IdTrx", "Descripcion", "CodCtivo", "Tipo") VALUES
    ('DEMO', '0056', 'Cambio de estado de solicitud', 4, 'PROCESO'),
    ('DEMO', '0500', 'Actualizacion de solicitud', 4, 'PROCESO')
ON CONFLICT DO NOTHING;
INSERT INTO "TMatrizProceso" ("IDKatios", "IDProceso", "EstOrigen", "SubEstadoOri", "EstDestino", "SubEstadoDes", "EstadoGeneral", "Accion", "TRX") VALUES
    ('DEMO', 'SOLICITUDES', 'RADICACION', 'RADICADA', 'Activo', 'Prevalidacion', 'PROCESO', 'ORIGINAR', '0056'),
    ('DEMO', 'SOLICITUDES', 'Activo', 'Prevalidacion', 'Activo', 'Radicacion', 'PROCESO', 'ORIGINAR', '0056'),
    ('DEMO', 'SOLICITUDES', 'Activo', 'Prevalidacion', 'Rechazado', 'RechazoFabrica', 'TERMINADO', 'RECHAZAR', '0056'),
    ('DEMO', 'SOLICITUDES', 'Activo', 'Prevalidacion', 'Verificacion', 'Comite', 'PROCESO', 'COMITE', '0056'),
    ('DEMO', 'SOLICITUDES', 'Activo', 'PostRadicacion', 'Activo', 'Digitalizacion', 'PROCESO', 'ORIGINAR', '0056'),
    ('DEMO', 'SOLICITUDES', 'Activo', 'PostRadicacion', 'Rechazado', 'RechazoFabrica', 'TERMINADO', 'RECHAZAR', '0056'),
    ('DEMO', 'SOLICITUDES', 'Activo', 'PostRadicacion', 'Verificacion', 'Comite', 'PROCESO', 'COMITE', '0056')
ON CONFLICT DO NOTHING;

-- ----- CausacionMX: the accrual of the promoters' customers' loans -----
-- Rosa, a promoter (the Comercial of her customers' loans); her credit is numbered by her document.
INSERT INTO "Personas" ("IdKatios", "TDoc", "NDoc", "Nombres", "Apellidos", "Celular", "Email", "TipoPersona") VALUES
    ('DEMO', '1', '79000002', 'Rosa', 'Villa Duarte', '3005550104', 'rosa.villa@promotoras.example', 'NATURAL')
ON CONFLICT DO NOTHING;
INSERT INTO "PNGeneral" ("IdKatios", "TDoc", "NDoc", "PERNombres", "PERApellidos") VALUES ('DEMO', '1', '79000002', 'Rosa', 'Villa Duarte')
ON CONFLICT DO NOTHING;
-- The customers' product: LIBRANZA's, with the blindaje among the concepts of an installment. The
-- promoters' credit product (the name the accrual reads): LIBRANZA's, with its general
-- configuration, its accrual transaction and the insurance that each promoter's credit carries.
INSERT INTO "ProductosxFondo"
SELECT (jsonb_populate_record(NULL::"ProductosxFondo", to_jsonb(p) || jsonb_build_object('Nombre', 'CREDITO-PROMOTORA', 'Linea', 'PROMOTORAS',
    'PagoCuota', '<PGCUOTA><PCUOTA NOMBRE="Capital" SIGLA="K" ACTIVO="true" REGLA="CUOTA" CORRIENTE="1" ORDEN="3"/>'
        || '<PCUOTA NOMBRE="Interes" SIGLA="I" ACTIVO="true" REGLA="CUOTA" CORRIENTE="1" ORDEN="2"/>'
        || '<PCUOTA NOMBRE="BLINDAJE" SIGLA="B" ACTIVO="true" REGLA="CUOTA" CORRIENTE="1" ORDEN="1"/></PGCUOTA>'))).*
FROM "ProductosxFondo" p WHERE p."IdKatios" = 'DEMO' AND p."Nombre" = 'LIBRANZA'
ON CONFLICT DO NOTHING;
INSERT INTO "ProductosxFondo"
SELECT (jsonb_populate_record(NULL::"ProductosxFondo", to_jsonb(p) || jsonb_build_object('Nombre', 'PROMOTORAS-IXRAVEX', 'Linea', 'PROMOTORAS',
    'PRODCONFGEN', '<CONFIGURACION/>', 'Administrativos', '<Adms><Adm Metodo="FIJO" Nombre="SEGURO" Valor="5000"/></Adms>',
    'TrxsPPal', replace(p."TrxsPPal"::text, '</TRXS>', '<TRX TRX="CAUSACION" IDTRX="0806"/></TRXS>')))).*
FROM "ProductosxFondo" p WHERE p."IdKatios" = 'DEMO' AND p."Nombre" = 'LIBRANZA'
ON CONFLICT DO NOTHING;
INSERT INTO "TRX" ("IdKatios", "IdTrx", "Descripcion", "CodCtivo", "Tipo") VALUES ('DEMO', '0806', 'Causacion de prestamo', 0, 'SISTEMA')
ON CONFLICT DO NOTHING;
-- The promoter's statement (report 1) and receipt (report 8), rendered by the report engine.
INSERT INTO "CodReportes" ("IdKatios", "IdCodigo", "Tipo", "Descripcion", "Codigo") VALUES
    ('DEMO', 711, '2', 'Estado de cuenta de la promotora (mrt)', '<StiSerializer type="Net" application="StiReport"><ReportName>EstadoCuentaPromotora</ReportName></StiSerializer>'),
    ('DEMO', 712, '2', 'Recibo de la promotora (mrt)', '<StiSerializer type="Net" application="StiReport"><ReportName>ReciboPromotora</ReportName></StiSerializer>')
ON CONFLICT DO NOTHING;
INSERT INTO "RPTemplate" ("IdKatios", "IdRep", "IdCodigo", "Descripcion") VALUES ('DEMO', '1', 711, 'Estado de cuenta'), ('DEMO', '8', 712, 'Recibo')
ON CONFLICT DO NOTHING;
