-- WE8Generales' procedures (servgen). Its tables live in the files of the lower parts that also use
-- them (TBLParametros, UsuariosSistema, Perfiles: db/009_RenveRex.sql).

-- TFM_GETPARAMETROS (TblParametros.getParametrosV2): the parameter rows of the group, of the
-- company APLICACION (the company itself, or TECFINANZAS for the application's own), as a JSON array.
CREATE OR REPLACE FUNCTION "TFM_GETPARAMETROS"("IDKATIOS" varchar, "GRUPO" varchar, "APLICACION" varchar)
RETURNS SETOF text LANGUAGE sql AS $$
    SELECT json_agg(json_build_object('Grupo', p."Grupo", 'Nivel', p."Nivel", 'Descripcion', p."Descripcion", 'Valor', p."Valor")
                    ORDER BY p."Descripcion")::text
    FROM "TBLParametros" p WHERE p."IdKatios" = coalesce(nullif($3, ''), $1) AND p."Grupo" = $2
    HAVING count(*) > 0
$$;
