/*
 * Loads the CRUD definition stored for a form or entity as JSON and reshapes it for callers.
 * getCrudByEntidad runs sf_getCrudByEntidad, parses the joined first column into the data entry,
 * and reports failures as an Error string instead of throwing. getCrudByIdForm calls it, turns an
 * Error entry or a missing data entry into an exception, and then normalises the result.
 */
using Newtonsoft.Json.Linq;
using System;
using System.Data.SqlClient;
using System.Diagnostics;
using System.Text;
using WE8Persistencia;
using Trace;
using Newtonsoft.Json;

namespace ServGenerales.Negocio
{
    public class RNCrud
    {
        private string gsIdLorrinix;
        private string gsConexion;
        private conectBD goConectBD;


        public RNCrud(string idLorrinix)
        {
            gsIdLorrinix = idLorrinix;
            goConectBD = new conectBD(gsIdLorrinix);
            gsConexion = goConectBD.getEmpresaBDat();
        }

        ///<summary>
        ///Recupera la información CRUD asociado a una entidad 
        ///</summary>
        ///<param name="string">ID entidad</param>
        ///<returns>Estructura JSON con la info de modificación, ingreso y eliminación para el formulario construido</returns>
        public JObject getCrudByEntidad(string idEntidad)
        {
            // The returned JObject holds either data (the parsed JSON) or Error (the message plus
            // line and column). It holds neither when the procedure returns no rows.
            we7Trace.GetInstance.escribir(0, "getCrudByEntidad", "Entró");
            JObject jRS = new JObject();
            string gsIdConexion = "";
            long glConexion = 0;

            GSQL goBD = new GSQL(gsConexion);
            SqlCommand goComando = goBD.crearComando(ref glConexion, ref gsIdConexion);

            try
            {
                SqlParameter oParm = new SqlParameter();

                goComando.Parameters.Clear();
                goComando.CommandType = System.Data.CommandType.StoredProcedure;
                goComando.CommandText = "sf_getCrudByEntidad";

                oParm = goComando.Parameters.Add("@idLorrinix", System.Data.SqlDbType.VarChar);
                oParm.Value = this.gsIdLorrinix;

                oParm = goComando.Parameters.Add("@idEntidad", System.Data.SqlDbType.VarChar);
                oParm.Value = idEntidad;
               
                goBD.sql_EjecutaSPQuery(goComando, ref glConexion, ref gsIdConexion);
                SqlDataReader datar = goComando.ExecuteReader();

                // A nonzero glConexion is raised as an exception so that it ends up in the Error
                // entry below.
                if (glConexion != 0)
                    throw new Exception("Error en comando: " + gsIdConexion);

                // Column 0 of every row is appended before parsing, so JSON split across rows
                // parses once it is joined. With no rows, data is left unset.
                if (datar.HasRows)
                {
                    string strResp = "";
                    while (datar.Read())
                        strResp += datar.GetString(0);

                    jRS["data"] = JToken.Parse(strResp);
                    
                }
                datar.Close();

            }
            catch (Exception err)
            {
                // Line and column come from the top frame of the exception's stack trace, and are
                // 0 when no debug symbols are available.
                StackFrame frame = (new System.Diagnostics.StackTrace(err)).GetFrame(0);
                we7Trace.GetInstance.escribir(0, "getCrudByEntidad", "Error: " + err.Message + ", linea: " 
                    + frame.GetFileLineNumber() + ", " + frame.GetFileColumnNumber());
                jRS["Error"] = "Error: " + err.Message + ", linea: " + frame.GetFileLineNumber() + ", "
                    + frame.GetFileColumnNumber();
            }
            // Runs outside the try, so the connection is closed both after success and after a
            // caught error.
            goBD.closeConnection();

            return jRS;
        }

        ///<summary>
        ///Recupera la información CRUD asociado a una vista por ID 
        ///</summary>
        ///<param name="string">ID entidad</param>
        ///<returns>Estructura JSON con la info de modificación, ingreso y eliminación para el formulario construido</returns>
        public JToken getCrudByIdForm(string idForm)
        {


            // idForm is passed straight through as the entity id. data must contain esquema,
            // registro and uiEsquema, since the Type of each one is read directly.
            we7Trace.GetInstance.escribir(0, "getCrudByIdForm", string.Format("Entra con idForm {0}", idForm));
            JToken crudResult = getCrudByEntidad(idForm);

            if (crudResult[("Error")] != null)
                throw new Exception(crudResult[("Error")].ToString());

            JToken crudData = crudResult[("data")];
            if (crudData == null)
                throw new Exception(string.Format("No se encontró información CRUD para idForm {0}", idForm));

            //Corrigiendo esquema
            if (crudData["esquema"].Type != JTokenType.Array)
                crudData["esquema"] = new JArray(crudData["esquema"]);

            // Each of esquema, registro and uiEsquema is wrapped in an array when it is a single
            // value and copied to a plural key. The singular key is then set to JSON null rather
            // than removed, so {"registro":{...}} becomes {"registro":null,"registros":[{...}]}.
            crudData["esquemas"] = crudData["esquema"];
            crudData["esquema"] = null;

            //Corrigiendo registro
            if (crudData["registro"].Type != JTokenType.Array)
                crudData["registro"] = new JArray(crudData["registro"]);

            crudData["registros"] = crudData["registro"];
            crudData["registro"] = null;

            //Corrigiendo uiEsquema
            if (crudData["uiEsquema"].Type != JTokenType.Array)
                crudData["uiEsquema"] = new JArray(crudData["uiEsquema"]);

            crudData["uiEsquemas"] = crudData["uiEsquema"];
            crudData["uiEsquema"] = null;

            // tablero is set to null as well, whether or not the procedure returned it.
            crudData["tablero"] = null;
            we7Trace.GetInstance.escribir(0, "getCrudByIdForm", "Sale");
            return crudData;
        }

    }
}
