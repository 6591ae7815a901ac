/*
 * Calls WsEsfa3 web methods over SOAP against the running site. Each test checks the seeded tables
 * they change, the files they write under the site's src folder, or the zipped and gzipped
 * DataSets they return. Where a customer endpoint (Braretia, Velvario, Jaltatia) carries the
 * behaviour, the test calls that endpoint and then expects plain WsEsfa3 to answer the same call
 * with a null Result, read through ResultOrNull. Ids come from Num or the NewId helper so each
 * test's rows are its own. Files the service writes are read back and deleted by the test.
 */
using System;
using System.Data;
using System.IO;
using System.Linq;
using Ionic.Zip;
using Xunit;

namespace EsfaServicio.Tests
{
    /// <summary>
    /// The web methods WsEsfa3 adds (Esfa3/WsEsfa3_8A.asmx.cs), by SOAP to the running site; where
    /// the base returns null by design, on the customer endpoint that overrides it too.
    /// </summary>
    public class WsEsfa3Tests
    {
        const string Ws = "WsEsfa3";
        /// <summary>
        /// Four levels up from the test binary's base directory, then src. The tickets, dbs/OUT and
        /// dbs/IN folders the tests read and write are expected under it.
        /// </summary>
        static readonly string SiteDir = Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "../../../../src"));
        // a 4x3 PNG: the device's photo, turned into a JPEG by the service
        static readonly string Png = "iVBORw0KGgoAAAANSUhEUgAAAAQAAAADCAIAAAA7ljmRAAAAEElEQVR4nGM4IScHRww4OQD1xwwxB+utmQAAAABJRU5ErkJggg==";

        /// <summary>
        /// Takes the first four bytes of a new Guid as a uint, reduces it mod 800000000 and adds
        /// 100000000, giving 100000000 to 899999999. For example, 1234567890 % 800000000 =
        /// 434567890, which becomes 534567890.
        /// </summary>
        static long Num() => 100000000 + BitConverter.ToUInt32(Guid.NewGuid().ToByteArray(), 0) % 800000000;
        /// <summary>
        /// Stored passwords are seeded in their encrypted form, through Cytenor.cls_helper.Encrypt
        /// with its encrypt_key.
        /// </summary>
        static string Enc(string s) => Cytenor.cls_helper.Encrypt(s, Cytenor.cls_helper.encrypt_key);
        /// <summary>
        /// Today(-1) is yesterday, formatted as yyyy-MM-dd for SQL literals.
        /// </summary>
        static string Today(int offset = 0) => DateTime.Today.AddDays(offset).ToString("yyyy-MM-dd");

        /// <summary>The Result element's text, or null when the method returned null.</summary>
        static string ResultOrNull(string endpoint, string method, params object[] nameValues) =>
            Soap.Call(endpoint, method, nameValues).Elements().FirstOrDefault()?.Value;

        /// <summary>
        /// The route goes under "ruta" and the date as three separate numbers.
        /// </summary>
        static object[] Day(string ruta, DateTime d) =>
            new object[] { "ruta", ruta, "fechaAnio", d.Year, "fechaMes", d.Month, "fechaDia", d.Day };

        [Fact]
        public void get_sales_detailed_report_Braretia_lists_stock_by_colour_then_size_per_store()
        {
            // The item codes are art followed by a size M01 and a colour, RED or BLU. They are
            // spread over two warehouses linked to the route.
            string route = Db.NewId("R"), art = Db.NewId(""), w1 = route + "A", w2 = route + "B";
            Db.Exec($"insert into t_warehouse_x_route (route_id, whs_code) values ('{route}','{w1}'),('{route}','{w2}')");
            Db.Exec($"insert into t_ubicaciones_x_bodega (warehouse_des, warehouse_id) values ('Centro','{w1}'),('Norte','{w2}')");
            Db.Exec($"insert into t_item_x_warehouse (item_id, on_hand, warehouse_id) values ('{art}M01RED',5,'{w1}'),('{art}M01RED',3,'{w2}'),('{art}M01BLU',7.4,'{w2}')");

            string report = Soap.Result("WsEsfa3Braretia", "get_sales_detailed_report", "idArticulo", art, "routeId", route);

            // Expected layout: for each colour, the colour plus "$" and a padded "TALLA" line, a
            // Tienda/Disponible header over 40 dashes, then one row per store padded to 30 and 7
            // characters and a blank line. Colour blocks are joined by '|'.
            string nl = Environment.NewLine, head = "Tienda".PadRight(20) + "Disponible".PadLeft(20) + nl + new string('-', 40) + nl;
            // BLU's on-hand 7.4 is shown as 7, and RED with two stores comes before BLU.
            Assert.Equal("RED$" + "TALLA: M01".PadLeft(25) + nl + head + "Centro".PadRight(30) + "5".PadLeft(7) + nl + "Norte".PadRight(30) + "3".PadLeft(7) + nl + nl
                + "|BLU$" + "TALLA: M01".PadLeft(25) + nl + head + "Norte".PadRight(30) + "7".PadLeft(7) + nl + nl, report);
            Assert.Null(ResultOrNull(Ws, "get_sales_detailed_report", "idArticulo", art, "routeId", route));
        }

        [Fact]
        public void get_erp_invoice_info_returns_the_ERP_invoice_and_its_lines()
        {
            long entry = Num(), num = Num();
            // Both invoices share doc_num and differ only in series 7 and 8.
            Db.Exec($"insert into t_invoice_erp (doc_entry, doc_num, series, system_company_id, card_code, card_name, doc_total, doc_status) values ({entry},{num},7,'C1','K1','Cliente',150,'O'),({entry + 1},{num},8,'C1','K2','Otro',9,'O')");
            Db.Exec($"insert into t_invoice_erp_row (doc_entry, line_num, item_code, quantity, price, line_total) values ({entry},0,'I1',2,50,100),({entry},1,'I2',1,50,50),({entry + 1},0,'I3',1,9,9)");

            // serieType 7 selects the first invoice only; the reply is a gzipped DataSet.
            var ds = Zip.ReadGzip(Soap.Result(Ws, "get_erp_invoice_info", "serieId", num, "serieType", 7, "routeId", "R1", "userId", "U1"));

            var inv = ds.Tables["t_invoice"].Rows.Cast<DataRow>().Single();
            // Exactly one header row, with doc_total 150 and card_name from the series-7 invoice.
            Assert.Equal(entry + ":Cliente:150", string.Join(":", inv["doc_entry"], inv["card_name"], inv["doc_total"]));
            // Only the two lines of that entry come back; the series-8 line I3 is excluded.
            Assert.Equal(new[] { "I1:100", "I2:50" }, ds.Tables["t_invoice_row"].Rows.Cast<DataRow>().Select(r => r["item_code"] + ":" + r["line_total"]).OrderBy(s => s));
        }

        [Fact]
        public void get_validation_document_info_marks_which_documents_the_server_holds()
        {
            string co = Db.NewId("C");
            // Only numbers 501 and 502 exist for this company.
            Db.Exec($"insert into t_invoice (system_company_id, doc_entry, doc_num, series, serie_type) values ('{co}',1,501,'A','IN'),('{co}',2,502,'A','IN')");

            // dt is sent as an array of string elements, each pipe-separated as
            // table|company|number|series|type|?|Y.
            var ds = Zip.ReadGzip(Soap.Result(Ws, "get_validation_document_info", "dt",
                new[] { 501, 502, 503 }.Select(n => new System.Xml.Linq.XElement((System.Xml.Linq.XNamespace)"http://tempuri.org/" + "string", $"t_invoice|{co}|{n}|A|IN|?|Y")),
                "routeId", "R1", "userId", "U1"));

            // status is Y for the two held numbers and N for 503, while local comes back N for all
            // three.
            Assert.Equal(new[] { "501:Y:N", "502:Y:N", "503:N:N" },
                ds.Tables["t_validation_document"].Rows.Cast<DataRow>().Select(r => r["doc_num"] + ":" + r["status"] + ":" + r["local"]));
        }

        [Fact]
        public void send_images_x_customer_Velvario_saves_each_photo_as_a_JPEG_and_replaces_the_customers_rows()
        {
            string customer = Db.NewId("K");
            // The customer's old row is expected to be gone after the call.
            Db.Exec($"insert into t_image_x_customer values ('{customer}', 'old.jpg')");

            Assert.Equal("Proceso exitoso (ws)", Soap.Result("WsEsfa3Velvario", "send_images_x_customer", "customer", customer, "img1", Png, "img2", Png));

            var paths = Db.Table($"select file_path from t_image_x_customer where customer_id = '{customer}' order by file_path").Rows.Cast<DataRow>().Select(r => (string)r[0]).ToList();
            // The files are named customer_1.jpg and customer_2.jpg, numbered by image parameter.
            Assert.Equal(new[] { customer + "_1.jpg", customer + "_2.jpg" }, paths.Select(Path.GetFileName));
            // Every saved file must begin with FF D8, the JPEG start-of-image marker, even though
            // a PNG was sent.
            foreach (var p in paths) { Assert.Equal(new byte[] { 0xFF, 0xD8 }, File.ReadAllBytes(p).Take(2)); File.Delete(p); }
            Assert.Null(ResultOrNull(Ws, "send_images_x_customer", "customer", customer, "img1", Png));
        }

        [Fact]
        public void send_images_x_item_saves_the_JPEG_once_a_day_per_document_line()
        {
            string route = Db.NewId("R"), item = Db.NewId("I");
            long entry = Num();
            // This row belongs to another item on the same entry and route, and must not be taken
            // as this item's image.
            Db.Exec($"insert into t_image_x_item (doc_entry, company, route_id, item_id, imagen) values ({entry}, 'C1', '{route}', 'OTRO', 'x.jpg')");

            string path = Soap.Result(Ws, "send_images_x_item", "docEntry", entry, "routeId", route, "company", "C1", "item", item, "img", Png);

            // The name is the current date as ddMMyyyy, then item, doc entry and route, each
            // separated by '_'.
            Assert.Equal($"{DateTime.Now:ddMMyyyy}_{item}_{entry}_{route}.jpg", Path.GetFileName(path));
            Assert.Equal(new byte[] { 0xFF, 0xD8 }, File.ReadAllBytes(path).Take(2));
            // The returned full path is also what the service stores in imagen.
            Assert.Equal(path, Db.Scalar($"select imagen from t_image_x_item where route_id = '{route}' and item_id = '{item}' and company = 'C1'"));
            // A second upload for the same line on the same day gets a null Result.
            Assert.Null(ResultOrNull(Ws, "send_images_x_item", "docEntry", entry, "routeId", route, "company", "C1", "item", item, "img", Png));
            File.Delete(path);
        }

        [Fact]
        public void user_login_accepts_the_directorys_user_and_refuses_a_wrong_password()
        {
            // Web.config appSetting ADUsers names the directory stand-in's user vendedor1:Clave.2026
            Assert.Equal("EXITO", Soap.Result(Ws, "user_login", "user", "vendedor1", "password", "Clave.2026"));
            // Any other password for the same user is answered with this exact text.
            Assert.Equal("wsERROR: Acceso denegado", Soap.Result(Ws, "user_login", "user", "vendedor1", "password", "Clave.2025"));
        }

        [Fact]
        public void notificar_fin_dia_registers_the_days_totals_then_stamps_a_repeat()
        {
            string route = Db.NewId("R");
            // d1 already has an end-of-day row with 4 invoices, and d2 has none.
            var d1 = new DateTime(2026, 3, 6); var d2 = d1.AddDays(1);
            Db.Exec($"insert into t_endday_x_route (route_id, date_ended, total_invoices) values ('{route}', '{d1:yyyy-MM-dd}', 4)");
            object[] Totals(DateTime d) => Day(route, d).Concat(new object[] { "totalFac", 5, "totalPed", 3, "totalTrasladosRec", 2 }).ToArray();

            // For d2 a new row is written with the sent totals and regdate left null.
            Assert.Equal("MSG|Proceso exitoso", Soap.Result(Ws, "notificar_fin_dia", Totals(d2)));
            // Repeating d1 keeps its total_invoices at 4 and only fills regdate.
            Assert.Equal("MSG|Proceso exitoso", Soap.Result(Ws, "notificar_fin_dia", Totals(d1)));

            var rows = Db.Table($"select date_ended, total_invoices, total_salesord, total_invreceipts, regdate from t_endday_x_route where route_id = '{route}' order by date_ended").Rows;
            Assert.Equal("4", rows[0]["total_invoices"].ToString());
            Assert.NotEqual(DBNull.Value, rows[0]["regdate"]);
            // Totals come back as decimals, hence 5m, 3m and 2m.
            Assert.Equal(new object[] { d2, 5m, 3m, 2m, DBNull.Value }, rows[1].ItemArray);
        }

        [Fact]
        public void validar_estado_docs_sets_each_documents_canceled_flag_in_one_transaction()
        {
            string series = Db.NewId("S");
            // Two invoices, numbers 1 and 2, in a fresh series, both with canceled 'N'.
            Db.Exec($"insert into t_invoice (system_company_id, doc_entry, doc_num, series, serie_type, canceled) values ('C1',{Num()},1,'{series}','IN','N'),('C1',{Num()},2,'{series}','IN','N')");
            // Each entry is pipe-separated as table|number|series|type|flag, sent as a string
            // array.
            object Docs(params string[] d) => d.Select(x => new System.Xml.Linq.XElement((System.Xml.Linq.XNamespace)"http://tempuri.org/" + "string", x));

            // The reply starts with the count of documents handled.
            Assert.Equal("2|MSG|Proceso exitoso", Soap.Result(Ws, "validar_estado_docs", "docs", Docs($"t_invoice|1|{series}|IN|Y", $"t_invoice|2|{series}|IN|Y")));
            // The batch fails on the non-numeric number "x", and its first entry setting invoice 1
            // back to N is not applied either.
            Assert.StartsWith("1|ERR|t_invoice|x|", Soap.Result(Ws, "validar_estado_docs", "docs", Docs($"t_invoice|1|{series}|IN|N", $"t_invoice|x|{series}|IN|N")));

            // Both flags are still Y from the first batch, which shows the failed batch was undone
            // as a whole.
            Assert.Equal("Y,Y", string.Join(",", Db.Table($"select canceled from t_invoice where series = '{series}' order by doc_num").Rows.Cast<DataRow>().Select(r => r[0])));
        }

        [Fact]
        public void consultar_cuentas_Braretia_reads_the_linked_servers_collections_report_here()
        {
            long slp = Num();
            // Of the four rows, "Tres" falls the day after fechaFin and "Otro" belongs to slp + 1,
            // so neither should be returned.
            Db.Exec($"insert into t_detalle_cobros (cardname, cardcode, docdate, no_fact1, \"valor de fact\", \"cod vendedor\", \"#abono\", efectivo) values " +
                    $"('Uno','K1','2026-01-10','F1',500,{slp},'A1',290),('Dos','K2','2026-01-31','F2',300,{slp},'A2',200),('Tres','K3','2026-02-01','F3',100,{slp},'A3',100),('Otro','K4','2026-01-10','F4',100,{slp + 1},'A4',100)");

            var ds = Zip.ReadGzip(Soap.Result("WsEsfa3Braretia", "consultar_cuentas", "fechaInicio", "2026-01-01", "fechaFin", "2026-01-31", "slpCode", slp, "routeId", "R1", "userId", "U1"));

            // The report's columns are named by number; 1, 2, 4, 6, 9 and 15 hold name, code,
            // invoice, value, payment and cash.
            Assert.Equal(new[] { "Uno:K1:F1:500:A1:290", "Dos:K2:F2:300:A2:200" }, ds.Tables["t_consulta_cuentas"].Rows.Cast<DataRow>()
                .Select(r => string.Join(":", r["1"], r["2"], r["4"], r["6"], r["9"], r["15"])));
            Assert.Null(ResultOrNull(Ws, "consultar_cuentas", "fechaInicio", "2026-01-01", "fechaFin", "2026-01-31", "slpCode", slp, "routeId", "R1", "userId", "U1"));
        }

        [Fact]
        public void obtener_credito_Jaltatia_returns_the_customers_credit_line()
        {
            string k1 = Db.NewId("K"), k2 = Db.NewId("K");
            // credit_line is stored as text, and k1's value must not be returned for k2.
            Db.Exec($"insert into t_customer (system_company_id, customer_id, credit_line) values ('C1','{k1}','2500'),('C1','{k2}','900')");

            Assert.Equal("900", Soap.Result("WsEsfa3Jaltatia", "obtener_credito", "routeId", "R1", "customerId", k2));
            Assert.Null(ResultOrNull(Ws, "obtener_credito", "routeId", "R1", "customerId", k2));
        }

        [Fact]
        public void semana_actual_gives_the_routes_calendar_week_for_the_date()
        {
            string route = Db.NewId("R");
            Db.Exec($"insert into calendario (ruta, fecha, semana) values ('{route}','2026-03-07',10),('{route}','2026-03-14',11)");

            // The method returns an UPDATE statement as text. A date with a calendar row for the
            // route takes that row's week.
            Assert.Equal("Update t_route set curr_week = 11", Soap.Result(Ws, "semana_actual", Day(route, new DateTime(2026, 3, 14))));
            // The day after, which has no calendar row, gives week 1.
            Assert.Equal("Update t_route set curr_week = 1", Soap.Result(Ws, "semana_actual", Day(route, new DateTime(2026, 3, 15))));
        }

        [Fact]
        public void validar_fin_de_dia_refuses_a_route_that_already_ended_today()
        {
            string open = Db.NewId("R"), ended = Db.NewId("R");
            Db.Exec($"insert into t_route (system_company_id, route_id) values ('C1','{open}'),('C1','{ended}')");
            // The open route ended yesterday and the other route ended today.
            Db.Exec($"insert into t_endday_x_route (route_id, date_ended) values ('{open}','{Today(-1)}'),('{ended}','{Today()}')");

            Assert.Equal("MSG|OK", Soap.Result(Ws, "validar_fin_de_dia", Day(open, DateTime.Today)));
            Assert.Equal($"ERR|La ruta {ended} ya registro el fin de dia de hoy", Soap.Result(Ws, "validar_fin_de_dia", Day(ended, DateTime.Today)));
        }

        [Fact]
        public void validar_inicializacion_db_closes_todays_open_request()
        {
            string route = Db.NewId("R"); long a = Num(), b = Num();
            // Both requests are open; a is from today and b from two days ago.
            Db.Exec($"insert into t_mobile_db_init (req_id, create_date, route_id, status) values ({a}, getdate(), '{route}', 'O'),({b}, getdate() - 2, '{route}', 'O')");

            Assert.Equal("MSG|Exito", Soap.Result(Ws, "validar_inicializacion_db", Day(route, DateTime.Today)));

            // Ordered newest first: only today's request was closed, and the older one stays open.
            Assert.Equal("C,O", string.Join(",", Db.Table($"select status from t_mobile_db_init where req_id in ({a},{b}) order by create_date desc").Rows.Cast<DataRow>().Select(r => r[0])));
        }

        [Fact]
        public void validar_carga_db_closes_todays_open_request_and_refuses_when_there_is_none()
        {
            string route = Db.NewId("R"); long a = Num(), b = Num();
            Db.Exec($"insert into t_mobile_db_load (req_id, create_date, route_id, status) values ({a}, getdate(), '{route}', 'O'),({b}, getdate() - 2, '{route}', 'O')");

            Assert.Equal("MSG|Exito", Soap.Result(Ws, "validar_carga_db", Day(route, DateTime.Today)));
            // Once today's request is closed, a second call finds none and is refused.
            Assert.Equal("ERR|No hay datos de carga de base para la ruta " + route, Soap.Result(Ws, "validar_carga_db", Day(route, DateTime.Today)));

            Assert.Equal("C,O", string.Join(",", Db.Table($"select status from t_mobile_db_load where req_id in ({a},{b}) order by create_date desc").Rows.Cast<DataRow>().Select(r => r[0])));
        }

        [Fact]
        public void validar_cambio_clave_closes_the_request_and_refuses_a_password_used_before()
        {
            string route = Db.NewId("R"), user = Db.NewId("U"); long a = Num(), b = Num(), c = Num();
            // The route's sale employee is the user whose password is being changed.
            Db.Exec($"insert into t_route (system_company_id, route_id, sale_employee_id) values ('C1','{route}','{user}')");
            Db.Exec($"insert into t_user (user_id, password) values ('{user}','{Enc("Actual.1")}')");
            // Two earlier passwords are in the log; the user's current one is different.
            Db.Exec($"insert into t_password_log (login_user_id, new_password, date_time) values ('{user}','{Enc("Vieja.1")}', getdate() - 9),('{user}','{Enc("Vieja.2")}', getdate() - 5)");
            // Each open request is identified by its provisional password, P1 to P3.
            Db.Exec($"insert into t_password_change_req (req_id, route_id, status, prov_pass) values ({a},'{route}','O','P1'),({b},'{route}','O','P2'),({c},'{route}','O','P3')");

            Assert.Equal("MSG|Exito", Soap.Result(Ws, "validar_cambio_clave", "ruta", route, "provisional", "P1", "nueva", "Nueva.3"));
            // Vieja.1 appears in the password log, so it is refused.
            Assert.Equal($"ERR|Esta clave ya fué utilizada anteriormente en la ruta {route} favor cambiar la nueva clave e intentar de nuevo",
                Soap.Result(Ws, "validar_cambio_clave", "ruta", route, "provisional", "P2", "nueva", "Vieja.1"));
            // a request without the new password is refused and stays open
            Assert.StartsWith("ERR|", Soap.Result(Ws, "validar_cambio_clave", "ruta", route, "provisional", "P3"));

            // Ordered by provisional password, only P1's request was closed, while P2 and P3 stay
            // open.
            Assert.Equal("C,O,O", string.Join(",", Db.Table($"select status from t_password_change_req where req_id in ({a},{b},{c}) order by prov_pass").Rows.Cast<DataRow>().Select(r => r[0])));
        }

        [Fact]
        public void enviar_impresion_writes_the_ticket_with_the_printers_cut_commands()
        {
            // The ticket file is named after the name parameter and lands in the tickets folder of
            // the site.
            string name = Db.NewId("T"), path = Path.Combine(SiteDir, "tickets", name + ".txt");

            // the Windows shell copy to the printer share can't start here: the ticket file is the result
            Assert.StartsWith("ERR|", Soap.Result(Ws, "enviar_impresion", "data", "LINEA 1{cut}LINEA 2", "name", name, "share", "CAJA1", "print", "EPSON"));

            // Each {cut} marker is replaced by this command sequence, and the same sequence is
            // appended at the end of the data.
            string cut = "\u001b@\u001dVA\u0001";
            Assert.Equal("LINEA 1" + cut + "LINEA 2" + cut, File.ReadAllText(path));
            File.Delete(path);
        }

        [Fact]
        public void get_mobile_db_zips_the_routes_prepared_database()
        {
            // Two prepared files for the route differ only in their date stamp; only the one
            // matching fecha is requested.
            string route = Db.NewId("R"), a = Path.Combine(SiteDir, "dbs", "OUT", route + "_20260307.a");
            File.WriteAllText(a, "base movil " + route);
            File.WriteAllText(Path.Combine(SiteDir, "dbs", "OUT", route + "_20260308.a"), "otra fecha");

            var zipBytes = Convert.FromBase64String(Soap.Result(Ws, "get_mobile_db", "routeId", route, "fecha", "20260307"));

            using (var zip = ZipFile.Read(new MemoryStream(zipBytes)))
            using (var content = new MemoryStream())
            {
                // The zip holds just the requested file under its own name.
                Assert.Equal(route + "_20260307.a", zip.Entries.Single().FileName);
                zip[0].Extract(content);
                Assert.Equal("base movil " + route, System.Text.Encoding.UTF8.GetString(content.ToArray()));
            }
            // The served file is removed from dbs/OUT, while the other date's file remains until
            // the test deletes it.
            Assert.False(File.Exists(a));
            File.Delete(Path.Combine(SiteDir, "dbs", "OUT", route + "_20260308.a"));
        }

        [Fact]
        public void send_mobile_db_unzips_the_devices_database_into_dbs_IN()
        {
            string route = Db.NewId("R"), a = Path.Combine(SiteDir, "dbs", "IN", route + "_20260307.a");
            // A password-protected zip with two entries.
            var zip = new ZipFile { Password = "ZIP_PASSWORD_PLACEHOLDER" };
            zip.AddEntry("movil.db", "base del dispositivo " + route);
            zip.AddEntry("otro.db", "segunda");
            var ms = new MemoryStream(); zip.Save(ms);

            // The stored name is built from route and fecha with the extension .a.
            Assert.Equal("EXITO: Archivo " + route + "_20260307.a enviado",
                Soap.Result(Ws, "send_mobile_db", "file", Convert.ToBase64String(ms.ToArray()), "routeId", route, "fecha", "20260307"));

            // The saved file holds the first entry's text, "base del dispositivo …", not
            // "segunda".
            Assert.Equal("base del dispositivo " + route, File.ReadAllText(a));
            // No .zip file is left beside the stored file.
            Assert.False(File.Exists(Path.ChangeExtension(a, ".zip")));
            File.Delete(a);
        }
    }
}
