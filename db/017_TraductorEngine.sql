-- TraductorEngine's demo rows (servgen): the order translation of DEMO (files PED_*.xml to JSON),
-- a template of CodReportes (db/007_ImportarEngine.sql) named by its prefix.
INSERT INTO "CodReportes" ("IdKatios", "IdCodigo", "Tipo", "Descripcion", "Codigo") VALUES
    ('DEMO', 1701, 'TRADUCIR', 'Pedido (xml a json)',
     '<TRADUCCION><CONFIG><TipoArchivoOrigen>xml</TipoArchivoOrigen><TipoTraduccion>XML</TipoTraduccion><TipoArchivoFinal>JSON</TipoArchivoFinal></CONFIG>'
     '<PLANTILLA><CREARNODO NOMBREELEMENTO="cliente" PATHXML="ROOT/Cliente"/>'
     '<CICLO PATHXML="Item"><CREARNODO NOMBREELEMENTO="color" PATHXML="Color" JSONARRAY="TRUE"><FUNCION NOMBRE="DICCIONARIO" PARAM1="COLORES"/></CREARNODO></CICLO>'
     '<DICCIONARIO><DIC ID="COLORES"><DATO CODIGO="R" VALOR="Rojo"/><DATO CODIGO="A" VALOR="Azul"/></DIC></DICCIONARIO>'
     '</PLANTILLA></TRADUCCION>')
ON CONFLICT DO NOTHING;
INSERT INTO "RPTemplate" ("IdKatios", "IdRep", "IdCodigo", "Descripcion") VALUES ('DEMO', 'PED', 1701, 'Traduccion de pedidos')
ON CONFLICT DO NOTHING;
