/*
 * Reads, lists and rewrites shift records for the id given to the constructor, through stored
 * procedures and parameterised SQL on the connection string resolved there. The read methods
 * return the JSON that the database writes to an output parameter, or an XML RESPUESTA document,
 * and turn failures into an Error property or error nodes instead of throwing. udpjornadas deletes
 * each incoming shift and inserts its header, per-person totals and time entries again. The
 * per-person totals come from HorasExtras, which spreads each time entry over the 24 clock hours,
 * fills the daily ordinary quota first and counts the rest as extra, split by day or night hour
 * and by whether the day is a Sunday or holiday.
 */
using System;
using System.Data;
using System.Xml;
using WE8Generales;
using WE8Persistencia;
using System.Data.SqlClient;
using System.Net.Mail;
using ServGenerales;
using Newtonsoft.Json.Linq;
using DateTimeExtensions;
using DateTimeExtensions.WorkingDays;


namespace Personas.Negocio
{
    /// <summary>
    /// Each public method builds its own GSQL objects on gsConexion, so an instance keeps no open
    /// connection between calls.
    /// </summary>
    public class RNJornadas
    {

        string gsIdKatios;
        string gsConexion;
        WE8Persistencia.conectBD goConectBD;

        /// <summary>
        /// The connection string is looked up once here through conectBD, and every later call
        /// reuses it.
        /// </summary>
        public RNJornadas(string isIdKatios)
        {
            gsIdKatios = isIdKatios;
            goConectBD = new WE8Persistencia.conectBD(gsIdKatios);
            gsConexion = goConectBD.getEmpresaBDat();
        }

        public JObject jornada(string id)
        {           
            JObject resPost;
            XmlDocument doc = new XmlDocument();
            try
            {

                WE8Persistencia.GSQL goGSQL = new GSQL(gsConexion);
                long error = 0;
                string descError = string.Empty;
                SqlCommand goCommand = goGSQL.crearComando(ref error, ref descError);
                SqlParameter parametro = new SqlParameter();
                goCommand.CommandType = CommandType.StoredProcedure;
                goCommand.CommandText = "get_jornadas";

                parametro = goCommand.Parameters.Add("@IDKATIOS", SqlDbType.VarChar); parametro.Value = gsIdKatios;
                parametro = goCommand.Parameters.Add("@IDJORNADA", SqlDbType.VarChar); parametro.Value = id;
                // Both date parameters get fixed strings rather than caller values, so only the id
                // varies between calls.
                parametro = goCommand.Parameters.Add("@FECHAINI", SqlDbType.VarChar); parametro.Value = "2022-01-01";
                parametro = goCommand.Parameters.Add("@FECHAFIN", SqlDbType.VarChar); parametro.Value = "2022-01-01";
                // Size -1 makes the output nvarchar(max), so long JSON is not cut off.
                parametro = goCommand.Parameters.Add("@result", SqlDbType.NVarChar, -1);
                parametro.Direction = ParameterDirection.Output;
                goCommand.ExecuteNonQuery();
                goGSQL.closeConnection();
                goGSQL.closeConnection();

                // If the output is empty or is not a JSON object, Parse throws and the catch
                // returns the message as an Error property.
                resPost = JObject.Parse(goCommand.Parameters["@result"].Value.ToString());

            }
            catch (Exception err)
            {
                // Any failure, from connecting to parsing, becomes {"Error": message}, so callers
                // must look for that property rather than catch.
                resPost = new JObject(new JProperty("Error", err.Message));
            }

            return resPost;
        }

        /// <summary>
        /// Uses the same procedure as jornada, but with an empty id and FI and FF passed through as
        /// unchecked text, so their format is whatever get_jornadas accepts.
        /// </summary>
        public JObject jornadas(string FI, string FF)
        {
            JObject resPost;
            XmlDocument doc = new XmlDocument();
            try
            {

                WE8Persistencia.GSQL goGSQL = new GSQL(gsConexion);
                long error = 0;
                string descError = string.Empty;
                SqlCommand goCommand = goGSQL.crearComando(ref error, ref descError);
                SqlParameter parametro = new SqlParameter();
                goCommand.CommandType = CommandType.StoredProcedure;
                goCommand.CommandText = "get_jornadas";

                parametro = goCommand.Parameters.Add("@IDKATIOS", SqlDbType.VarChar); parametro.Value = gsIdKatios;
                parametro = goCommand.Parameters.Add("@IDJORNADA", SqlDbType.VarChar); parametro.Value = "";
                parametro = goCommand.Parameters.Add("@FECHAINI", SqlDbType.VarChar); parametro.Value = FI;
                parametro = goCommand.Parameters.Add("@FECHAFIN", SqlDbType.VarChar); parametro.Value = FF;
                parametro = goCommand.Parameters.Add("@result", SqlDbType.NVarChar, -1);
                parametro.Direction = ParameterDirection.Output;
                goCommand.ExecuteNonQuery();
                goGSQL.closeConnection();

                resPost = JObject.Parse(goCommand.Parameters["@result"].Value.ToString());

            }
            catch (Exception err)
            {
                resPost = new JObject(new JProperty("Error", err.Message));
            }

            return resPost;
        }

        /// <summary>
        /// Returns the XML that sql_SeleccionRegistrosXMLExplicit builds from get_lastidjornada, or
        /// a RESPUESTA document with ERROR and DESCRIPCION when the call fails or finds no rows.
        /// </summary>
        public XmlDocument getLastIdJornada()
        {
            XmlDocument doc = new XmlDocument();
            try
            {

                WE8Persistencia.GSQL goGSQL = new WE8Persistencia.GSQL(gsConexion);
                long error = 0;
                string descError = "";
                SqlCommand goCommand = goGSQL.crearComando(ref error, ref descError);
                SqlParameter parametro = new SqlParameter();

                goCommand.Parameters.Clear();
                goCommand.CommandType = CommandType.StoredProcedure;
                goCommand.CommandText = "get_lastidjornada";
                parametro = goCommand.Parameters.Add("@IDKATIOS", SqlDbType.VarChar); parametro.Value = gsIdKatios;

                doc = goGSQL.sql_SeleccionRegistrosXMLExplicit(goCommand, ref error, ref descError, false, false);

                goGSQL.closeConnection();

                // A nonzero error short-circuits the test, so the result is inspected only on
                // success. An empty RESPUESTA root counts as no rows. A missing root makes
                // SelectSingleNode return null, and the exception ends in the catch as 9999.
                if (error != 0 || doc.SelectSingleNode("/RESPUESTA").HasChildNodes == false)
                {
                    doc = new XmlDocument();
                    if (error != 0)
                    {
                        // descError is concatenated into the markup as is, so text with markup
                        // characters makes LoadXml throw, which also ends as 9999.
                        doc.LoadXml("<RESPUESTA><ERROR>" + error + "</ERROR><DESCRIPCION>" + descError + "</DESCRIPCION></RESPUESTA>");
                    }
                    else
                    {
                        // 1001 marks a call that succeeded but returned nothing.
                        doc.LoadXml("<RESPUESTA><ERROR>1001</ERROR><DESCRIPCION>CONSULTA SIN REGISTROS - get_lastidjornada</DESCRIPCION></RESPUESTA>");
                    }
                }

            }
            catch (Exception)
            {
                doc = new XmlDocument();
                doc.LoadXml("<RESPUESTA><ERROR>9999</ERROR><DESCRIPCION>ERROR NO CONTROLADO get_lastidjornada</DESCRIPCION></RESPUESTA>");
            }

            return doc;
        }

        /// <summary>
        /// For every element of data["Jornadas"], runs DEL_jornadas for its idjornada. It then
        /// inserts the header into jornadaenc, one jornadaper row per person in detalle with totals
        /// from HorasExtras, and one jornadaperdet row per entry in that person's detallehoras.
        /// Each statement gets its own GSQL, closed before the next one.
        /// </summary>
        public JObject udpjornadas(JObject data)
        {
            JObject resPost;
            XmlDocument doc = new XmlDocument();
            try
            {
                long error = 0;
                string descError = string.Empty;

                // This empty object is also what comes back, with nothing written, when Jornadas
                // is present but not an array.
                resPost = JObject.Parse("{}");

                // If Jornadas is missing, the indexer gives null and .Type throws, and the catch
                // reports it.
                if (data["Jornadas"].Type == JTokenType.Array)
                {
                    foreach (JToken dat in data["Jornadas"])
                    {

                        //DELETE ENCABEZADO
                        WE8Persistencia.GSQL goGSQL0 = new GSQL(gsConexion);
                        SqlCommand goCommand0 = goGSQL0.crearComando(ref error, ref descError);
                        SqlParameter parametro = new SqlParameter();
                        goCommand0.CommandType = CommandType.StoredProcedure;
                        goCommand0.CommandText = "DEL_jornadas";

                        parametro = goCommand0.Parameters.Add("@IDKATIOS", SqlDbType.VarChar); parametro.Value = gsIdKatios;
                        parametro = goCommand0.Parameters.Add("@IDJORNADA", SqlDbType.VarChar); parametro.Value = dat["idjornada"];

                        // The delete runs before any insert for the same idjornada, so sending a
                        // shift again goes through delete and a full reinsert.
                        goCommand0.ExecuteNonQuery();
                        goGSQL0.closeConnection();

                        //INSERT ENCABEZADO
                        WE8Persistencia.GSQL goGSQL = new WE8Persistencia.GSQL(gsConexion);

                        // There is no column list, so the five values must follow jornadaenc's
                        // column order.
                        string sentence = "INSERT INTO jornadaenc VALUES(@p0,@p1,@p2,@p3,@p4)";
                        EjecutaSentencia(goGSQL, sentence, new object[] {
                            gsIdKatios,
                            ValorTexto(dat["idjornada"]),
                            ValorTexto(dat["fhinicio"]),
                            ValorTexto(dat["fhfin"]),
                            ValorTexto(dat["rol"]) }, ref error, ref descError);
                        goGSQL.closeConnection();

                        //INSERT PERSONAS
                        foreach (JToken per in dat["detalle"])
                        {

                            // The totals are computed before this person's rows are written, so an
                            // unparsable date throws here and abandons the rest of the batch.
                            // Index k is the sum of tablero column k+3, and indexes 0 and 1 may be
                            // overwritten. The insert below maps HL to 0, HED to 1, HEN to 2, RN
                            // to 3, FHED to 4, FHEN to 5, FRN to 6 and FHL to 7.
                            double[] newdata = HorasExtras((JObject)per);

                            WE8Persistencia.GSQL goGSQL1 = new WE8Persistencia.GSQL(gsConexion);
                            sentence = "INSERT INTO jornadaper (idkatios,idjornada,tdoc,ndoc,HL,RN,HED,HEN,FRN,FHED,FHL,FHEN) VALUES(@p0,@p1,@p2,@p3,@p4,@p5,@p6,@p7,@p8,@p9,@p10,@p11)";
                            EjecutaSentencia(goGSQL1, sentence, new object[] {
                                gsIdKatios,
                                ValorTexto(dat["idjornada"]),
                                ValorTexto(per["tdoc"]),
                                ValorTexto(per["ndoc"]),
                                newdata[0],
                                newdata[3],
                                newdata[1],
                                newdata[2],
                                newdata[6],
                                newdata[4],
                                newdata[7],
                                newdata[5] }, ref error, ref descError);
                            goGSQL1.closeConnection();

                            //INSERT REGISTROS
                            foreach (JToken value in per["detallehoras"])
                            {

                                WE8Persistencia.GSQL goGSQL2 = new WE8Persistencia.GSQL(gsConexion);
                                sentence = "INSERT INTO jornadaperdet (idkatios,idjornada,tdoc,ndoc,fhentrada,fhsalida,tiempo,observaciones) VALUES(@p0,@p1,@p2,@p3,@p4,@p5,@p6,@p7)";

                                EjecutaSentencia(goGSQL2, sentence, new object[] {
                                    gsIdKatios,
                                    ValorTexto(dat["idjornada"]),
                                    ValorTexto(per["tdoc"]),
                                    ValorTexto(per["ndoc"]),
                                    ValorTexto(value["fhentrada"]),
                                    ValorTexto(value["fhsalida"]),
                                    ValorTexto(value["difhoras"]),
                                    ValorTexto(value["observacion"]) }, ref error, ref descError);
                                goGSQL2.closeConnection();

                            }

                        }

                    }
                }

                // EjecutaSentencia never throws. It sets error and descError and the loops carry
                // on, so one failed insert does not stop the later ones, and only the message left
                // in descError at the end is reported.
                if (error != 0)
                {
                    resPost = new JObject(new JProperty("Error", descError));
                }

            }
            catch (Exception err)
            {
                // An exception outside EjecutaSentencia, such as a failed delete or a bad date,
                // stops the rest of the batch. Statements that already ran are not undone here.
                resPost = new JObject(new JProperty("Error", err.Message));
            }

            // When every statement has succeeded, this returns an empty object.
            return resPost;
        }

        /// <summary>
        /// A missing key becomes an empty string rather than null, so these columns get '' and
        /// never DBNull.
        /// </summary>
        private static string ValorTexto(JToken valor)
        {
            return valor == null ? string.Empty : valor.ToString();
        }

        private static void EjecutaSentencia(WE8Persistencia.GSQL goGSQL, string sentence, object[] valores, ref long error, ref string descError)
        {
            try
            {
                SqlCommand goCommand = goGSQL.crearComando(ref error, ref descError);
                goCommand.CommandType = CommandType.Text;
                goCommand.CommandText = sentence;
                for (int i = 0; i < valores.Length; i++)
                {
                    // AddWithValue infers the SQL type from the .NET value, and null becomes
                    // DBNull.
                    goCommand.Parameters.AddWithValue("@p" + i, valores[i] ?? DBNull.Value);
                }
                goCommand.ExecuteNonQuery();
            }
            catch (Exception err)
            {
                error = 1;
                descError = err.Message;
            }
        }



        /// <summary>
        /// Rows of tablero are clock hours. Column 1 holds the fraction of each hour worked on the
        /// entry day and column 2 the hours after midnight. Columns 3 to 10 receive the classified
        /// hours that are summed into the eight results. Rows are hours, not dates, so entries on
        /// different days add to the same rows.
        /// </summary>
        static double[] HorasExtras(JObject inRegistros)
        {
            double[] toReturn = new double[8];
            string[] dias = new string[] { "N", "N", "N", "N",  "N", "N", "D", "D", "D", "D", "D", "D", "D", "D", "D",  "D", "D", "D", "D", "D", "D", "N", "N", "N" };//INDICA QUE TIPO DE HORA ES
            string[] tipodiasregistro = new string[2];
            String deco1, salco1; //CONVIERTE HORAS ANSI A COMPARAR
            int diaent, diasal, horaent, horasal;
            double minent, minsal, jornadadiaria = 8.5;
            string diasemana = "";
            int hora, indexci, totalhoras;
            double difsaleni1 = 0, difentrada1 = 0, coninihoras2 = 0;
            int extras = 0;
            double ajuste = 0;
            double[,] tablero = new double[24, 11];
            int columnadia;

            foreach (JToken value in inRegistros["detallehoras"])
            {
                deco1 = Convert.ToDateTime(value["fhentrada"].ToString()).ToString("M/d/yyyy HH:mm");
                salco1 = Convert.ToDateTime(value["fhsalida"].ToString()).ToString("M/d/yyyy HH:mm");
                diaent = Convert.ToDateTime(value["fhentrada"].ToString()).Day;
                diasal = Convert.ToDateTime(value["fhsalida"].ToString()).Day;
                horaent = Convert.ToDateTime(value["fhentrada"].ToString()).Hour;
                horasal = Convert.ToDateTime(value["fhsalida"].ToString()).Hour;
                diasemana = DateTime.Parse(value["fhentrada"].ToString()).DayOfWeek.ToString();
                // Once an entry starts on a Wednesday the quota stays 7 for later entries, because
                // otherwise the ternary keeps the previous value.
                jornadadiaria = diasemana.Equals("Wednesday") ? 7 : jornadadiaria;//MIERCOLES AJUSTARA HORAS ORDINARIAS
                DateTime diaconhora1 = Convert.ToDateTime(value["fhentrada"].ToString());
                DateTime diaconhora2 = Convert.ToDateTime(value["fhsalida"].ToString());
                // Overwritten for each entry, so only the last entry's day types decide how all
                // hours are classified.
                tipodiasregistro = Dias(diaconhora1, diaconhora2);
                // Only the day of the month is compared and 24 is added once, so a shift is
                // treated as ending no later than the next day.
                if (diasal != diaent)//MAYOR A UN DIA
                {
                    horasal += 24;
                }

                // For example, 08:10 to 08:40 gives 0.5 at hour 8. In the other branch, 07:30 to
                // 16:15 gives 0.5 at hour 7 and 0.25 at hour 16.
                if (horaent == horasal) //IGUAL UNA HORA
                {
                    difsaleni1 = 0;
                    difentrada1 = (Convert.ToDateTime(value["fhsalida"].ToString()).Minute - Convert.ToDateTime(value["fhentrada"].ToString()).Minute) / 60.0;
                }
                else
                {
                    difsaleni1 = Convert.ToDateTime(value["fhsalida"].ToString()).Minute / 60.0;
                    difentrada1 = (60 - Convert.ToDateTime(value["fhentrada"].ToString()).Minute) / 60.0;
                }

                // Hours past 23 wrap back to rows 0 to 23 in column 2. The hours in between are
                // set to 1 rather than added, so overlapping entries don't count them twice, while
                // the edge fractions accumulate.
                for (hora = horaent; hora <= horasal; hora++)
                {
                    if (hora < 24)
                    {
                        indexci = 1;
                    }
                    else
                    {
                        indexci = 2;
                    }

                    if (hora < 24)
                    {
                        totalhoras = hora;
                    }
                    else
                    {
                        totalhoras = hora - 24;
                    }

                    if (hora == horaent)
                    {
                        tablero[totalhoras, indexci] += difentrada1;
                    }
                    if (hora == horasal)
                    {
                        tablero[totalhoras, indexci] += difsaleni1;
                    }
                    if (hora != horasal && hora != horaent)
                    {
                        tablero[totalhoras, indexci] = 1;
                    }

                }


                Console.WriteLine(value);
            }

            // Walks column 1 and then column 2 with one running total, coninihoras2, that is never
            // reset, so the quota carries across midnight. Each hour first fills what is left of
            // the quota as ordinary time: column 3 for day and 6 for night, or 10 and 9 on a
            // Sunday or holiday. Anything above the quota goes to extras: column 4 for day and 5
            // for night, or 7 and 8.
            for (columnadia = 1; columnadia <= 2; columnadia++)
            {
                int indexordinario = 4;
                int indexntordinario = 5;
                int indexthfestivo = 6;
                for (int total = 0; total <= 23; total++)
                {
                    if (coninihoras2 <= jornadadiaria)
                    {
                        //HORAS ORDINARIAS DIURNAS
                        double horasordinarias = tablero[total, columnadia];
                        // At the hour that reaches the quota, only the remainder counts as
                        // ordinary, and ajuste keeps that amount so the extra step can subtract
                        // it.
                        if (coninihoras2 + tablero[total, columnadia] >= jornadadiaria)
                        {
                            horasordinarias = (jornadadiaria - coninihoras2);
                            ajuste = horasordinarias;
                        }
                        coninihoras2 += horasordinarias;

                        if (tipodiasregistro[columnadia - 1] == "F")
                        {
                            indexthfestivo = 9;
                            //HORA FESTIVO DIURNO O NOCTURNOF
                            if (dias[total] == "N")
                            {
                                tablero[total, indexthfestivo] += horasordinarias;
                            }
                            else
                            {
                                tablero[total, 10] += horasordinarias;
                            }
                        }
                        else
                        {
                            if (dias[total] == "N")
                            {
                                tablero[total, indexthfestivo] += horasordinarias;
                            }
                            else
                            {
                                tablero[total, 3] += horasordinarias;
                            }
                        }

                    }


                    double horasextras = tablero[total, columnadia];

                    // Trace for 07:30 to 16:15 on a plain Monday: at hour 15 the total goes from
                    // 7.5 to 8.5 with 1 ordinary, ajuste 1 and 0 extra. Hour 16 enters the
                    // ordinary branch with 0 left, so ajuste becomes 0, its 0.25 goes to column 4,
                    // and the total becomes 8.75.
                    if (coninihoras2 == jornadadiaria) horasextras = horasextras - ajuste;
                    if (coninihoras2 >= jornadadiaria && horasextras > 0)
                    {
                        coninihoras2 += horasextras;

                        //HORAS EXTRAS
                        if (tipodiasregistro[columnadia - 1] == "F")
                        {
                            indexordinario = 7;
                            indexntordinario = 8;
                            if (dias[total] == "N")
                            {
                                tablero[total, indexntordinario] += horasextras;
                            }
                            if (dias[total] == "D")
                            {
                                tablero[total, indexordinario] += horasextras;
                            }
                        }
                        else
                        {
                            if (dias[total] == "N")
                            {
                                tablero[total, indexntordinario] += horasextras;
                            }
                            if (dias[total] == "D")
                            {
                                tablero[total, indexordinario] += horasextras;
                            }
                        }

                    }




                }



            }

            int countcolumn = 0;
            // Column 3 becomes result index 0, and so on up to column 10 as index 7.
            for (int colum = 3; colum < 11; colum++)
            {
                double sumacolumna = 0;
                for (int row = 0; row < 24; row++)
                {
                    sumacolumna += tablero[row, colum];
                }
                toReturn[countcolumn] += sumacolumna;
                countcolumn++;
                Console.WriteLine("Sum of column[{0}]: {1}", colum, sumacolumna);
            }

            // On a short day where not both days are Sunday or holiday, index 1 becomes the
            // negative shortfall. For example, 6 hours on a Monday gives 6 - 8.5 = -2.5.
            if (coninihoras2 < jornadadiaria && coninihoras2 > 0)
            {
                if ((!tipodiasregistro[0].Equals("F")) || (!tipodiasregistro[1].Equals("F")))
                {
                    toReturn[1] = coninihoras2 - jornadadiaria;

                }
            }
            // From 5 hours up to just under the quota, index 0 is replaced by the total minus 0.5,
            // whatever column 3 held, so the 6-hour day gives 5.5. With no entries, every result
            // stays 0.
            if (coninihoras2 >= 5 && coninihoras2 < jornadadiaria)
            {
                toReturn[0] = coninihoras2 - 0.5;
            }
            return toReturn;
        }

        /// <summary>
        /// Marks the entry date [0] and the exit date [1] as F when it is a Sunday or a holiday in
        /// the DateTimeExtensions es-CO calendar, and as N otherwise.
        /// </summary>
        private static string[] Dias(DateTime dia1, DateTime dia2)
        {
            string[] toReturn = new string[2];

            if ("Sunday" == dia1.DayOfWeek.ToString() || dia1.IsHoliday(new WorkingDayCultureInfo("es-CO", null)))
            {
                toReturn[0] = "F";
            }
            else
            {
                toReturn[0] = "N";
            }
            if ("Sunday" == dia2.DayOfWeek.ToString() || dia2.IsHoliday(new WorkingDayCultureInfo("es-CO", null)))
            {
                toReturn[1] = "F";
            }
            else
            {
                toReturn[1] = "N";
            }

            return toReturn;
        }

    }
}
