/*
 * Builds and runs the SQL that gathers the data for one salesperson's route: the route itself,
 * users, vehicles, messages, customers, calendar, cash limits, sales goals, and the surveys with
 * their questions, answers and answer conditions. Most survey queries paste the text from
 * get_survey_sql in as a derived table and join to its system_company_Id and survey_id, so they
 * return rows only for the surveys that query yields. get_route_values turns a user id into a
 * route id and company id, and most other methods take those two ids as input. Most methods return
 * a DataTable from DBManager.GetDatatable with a table name matching the source table.
 * DatFechaRuta and IdRuta are instance members that some queries read, and get_sale_goals_det may
 * also set DatFechaRuta.
 */
using System;
using System.Linq;
using System.Web;
using System.Web.Services;
using System.Xml.Serialization;
using System.Data.SqlClient;
using System.Data;
using System.Text;
using Cytenor.Data;
using Cytenor.Application.eSFA.Data;
using System.Globalization;


namespace EsfaServicio.WebServices
{
    public partial class WsEsfaMobile38 : WsCommonService
    {
        #region obtencion de la data
        // obtiene los datos del sql de la tabla de pregunta
        private string get_question_sql(string strRouteId, string strSystemCompanyId)
        {
            // The query joins questions to their survey links in t_question_x_survey, then to the
            // route's surveys. There is no distinct, so a question linked to two of those surveys
            // comes back twice, once per link.
            StringBuilder strSql = new StringBuilder();


            strSql.Append(" select  \ta.question_id,");
            strSql.Append(" #trim#(a.system_company_Id) system_company_Id,");
            strSql.Append(" a.question_type_id,");
            strSql.Append(" a.description");
            // Tables are listed with commas and joined only through the where clause, so every
            // join condition below is needed. Dropping one would turn that pair into a cross
            // product.
            strSql.Append(" from  t_question a, t_question_x_survey b , (");
            //Se agrega codigo para enviar la encuesta que esta realmente en la ruta
            strSql.Append(get_survey_sql(strRouteId, strSystemCompanyId));
            strSql.Append(") c ");
            strSql.Append(" where  (a.system_company_Id = b.system_company_Id  and ");
            strSql.Append(" a.question_id = b.question_id) ");
            // The link table's company and survey columns are wrapped in #trim# before they are
            // compared with the survey subquery's columns, in the same way the selected columns
            // are.
            strSql.Append(" and c.system_company_Id = #trim#(b.system_company_Id)");
            strSql.Append(" and c.survey_id = #trim#(b.survey_id)");

            return strSql.ToString();

        }
        // obtiene los datos del sql de la tabla de pregunta

        private string get_question_x_survey_sql(string strRouteId, string strSystemCompanyId)
        {
            // Returns one row per question-to-survey link for the route's surveys, with that
            // link's priority. This gives the client the question order inside each survey.
            StringBuilder strSql = new StringBuilder();
            strSql.Append(" select");
            strSql.Append(" b.question_id,");
            strSql.Append(" b.survey_id,");
            strSql.Append(" #trim#(b.system_company_Id) system_company_Id,");
            strSql.Append(" b.priority");
            strSql.Append(" from  t_question_x_survey b , ( ");
            //Se agrega codigo para enviar la encuesta que esta realmente en la ruta
            strSql.Append(get_survey_sql(strRouteId, strSystemCompanyId));
            strSql.Append(" ) c ");
            strSql.Append(" where  ");
            strSql.Append("  c.system_company_Id = #trim#(b.system_company_Id)");
            strSql.Append(" and c.survey_id = #trim#(b.survey_id)");
            return strSql.ToString();
        }
        // obtiene los datos del sql de la tabla de respuestas
        private string get_answer_sql(string strRouteId, string strSystemCompanyId)
        {
            StringBuilder strSql = new StringBuilder();
            // Distinct is needed because the same answer can hang from several questions, or from
            // a question in several surveys. Without it, each of those paths would add a copy of
            // the answer row.
            strSql.Append(" select distinct ");
            strSql.Append(" a.answer_id,");
            strSql.Append(" #trim#(a.system_company_Id) system_company_Id ,");
            strSql.Append(" a.description,");
            strSql.Append(" a.user_define");
            strSql.Append(" from  ");
            strSql.Append(" t_answer a");
            strSql.Append(" , t_answer_x_question b");
            strSql.Append(" , t_question c");
            strSql.Append(" , t_question_x_survey e");
            strSql.Append(" , ( ");
            //Se agrega codigo para poner la encuesta que realmente esta en la ruta
            strSql.Append(get_survey_sql(strRouteId, strSystemCompanyId));
            strSql.Append(" )  f");
            // Each table is pinned to the company of the survey subquery f, and e is also pinned
            // to f's survey. The rest chains answer to answer link (a.answer_id = b.answer_id),
            // answer link to question, and question to survey link, all within one company.
            strSql.Append(" where  (#trim#(e.system_company_Id) = f.system_company_Id  and ");
            strSql.Append(" #trim#(e.survey_id) = f.survey_id  and ");
            strSql.Append(" #trim#(c.system_company_Id) = f.system_company_Id  and ");
            strSql.Append(" #trim#(b.system_company_Id) = f.system_company_Id  and ");
            strSql.Append(" #trim#(a.system_company_Id) = f.system_company_Id  and ");
            strSql.Append(" c.system_company_Id = e.system_company_Id  and ");
            strSql.Append(" c.question_id = e.question_id  and ");
            strSql.Append(" b.system_company_Id = e.system_company_Id  and ");
            strSql.Append(" b.question_id = e.question_id  and ");
            strSql.Append(" a.system_company_Id = e.system_company_Id  and ");
            strSql.Append(" b.system_company_Id = c.system_company_Id  and ");
            strSql.Append(" b.question_id = c.question_id  and ");
            strSql.Append(" a.system_company_Id = c.system_company_Id  and ");
            strSql.Append(" a.system_company_Id = b.system_company_Id  and ");
            strSql.Append(" a.answer_id = b.answer_id) ");
            return strSql.ToString();
        }
        // obtiene las respuestas de las preguntas
        private string get_answer_x_question_sql(string strRouteId, string strSystemCompanyId)
        {
            // Uses the same joins as get_answer_sql but selects the answer-to-question link
            // columns and has no distinct. A link whose question sits in two of the route's
            // surveys therefore appears once per survey.
            StringBuilder strSql = new StringBuilder();
            strSql.Append(" select ");
            strSql.Append(" b.answer_id,");
            strSql.Append(" b.question_id,");
            strSql.Append(" #trim#(b.system_company_Id) system_company_Id ");
            strSql.Append(" from  ");
            strSql.Append(" t_answer a");
            strSql.Append(" , t_answer_x_question b");
            strSql.Append(" , t_question c");
            strSql.Append(" , t_question_x_survey e");
            strSql.Append(" , ( ");
            //Se agrega codigo para enviar la encuesta que esta realmente en la ruta
            strSql.Append(get_survey_sql(strRouteId, strSystemCompanyId));
            strSql.Append(" ) f");
            strSql.Append(" where  (#trim#(e.system_company_Id) = f.system_company_Id  and ");
            strSql.Append(" #trim#(e.survey_id) = f.survey_id  and ");
            strSql.Append(" #trim#(c.system_company_Id) = f.system_company_Id  and ");
            strSql.Append(" #trim#(b.system_company_Id) = f.system_company_Id  and ");
            strSql.Append(" #trim#(a.system_company_Id) = f.system_company_Id  and ");
            strSql.Append(" c.system_company_Id = e.system_company_Id  and ");
            strSql.Append(" c.question_id = e.question_id  and ");
            strSql.Append(" b.system_company_Id = e.system_company_Id  and ");
            strSql.Append(" b.question_id = e.question_id  and ");
            strSql.Append(" a.system_company_Id = e.system_company_Id  and ");
            strSql.Append(" b.system_company_Id = c.system_company_Id  and ");
            strSql.Append(" b.question_id = c.question_id  and ");
            strSql.Append(" a.system_company_Id = c.system_company_Id  and ");
            strSql.Append(" a.system_company_Id = b.system_company_Id  and ");
            strSql.Append(" a.answer_id = b.answer_id) ");
            return strSql.ToString();
        }
        // obtiene datos del sql de la tabla de condiciones de preguntas
        private string get_question_set_sql(string strRouteId, string strSystemCompanyId)
        {
            // Selects rows of t_question_set for questions that belong to the route's surveys.
            // Each row holds a question, an answer and a related_to value. The joins mirror
            // get_answer_sql, with c as the survey link and e as the survey subquery.
            StringBuilder strSql = new StringBuilder();
            strSql.Append(" select");
            strSql.Append(" a.answer_id,");
            strSql.Append(" a.related_to,");
            strSql.Append(" #trim#(a.system_company_Id) system_company_Id,");
            strSql.Append(" a.question_id");
            strSql.Append(" from ");
            strSql.Append(" t_question_set a");
            strSql.Append(" , t_question b");
            strSql.Append(" , t_question_x_survey c");
            strSql.Append(" , (");
            //Se agrega la encuesta que realmente esta en la ruta
            strSql.Append(get_survey_sql(strRouteId, strSystemCompanyId));
            strSql.Append(") e");
            strSql.Append(" where  (#trim#(c.system_company_Id) = e.system_company_Id  and ");
            strSql.Append(" #trim#(c.survey_id) = e.survey_id  and ");
            strSql.Append(" #trim#(b.system_company_Id) = e.system_company_Id  and ");
            strSql.Append(" #trim#(a.system_company_Id) = e.system_company_Id  and ");
            strSql.Append(" b.system_company_Id = c.system_company_Id  and ");
            strSql.Append(" b.question_id = c.question_id  and ");
            strSql.Append(" a.question_id = c.question_id  and ");
            strSql.Append(" a.system_company_Id = c.system_company_Id  and ");
            strSql.Append(" a.question_id = b.question_id  and ");
            strSql.Append(" a.system_company_Id = b.system_company_Id) ");
            return strSql.ToString();
        }
        // obtiene la data de tipo de preguntas
        protected DataTable get_question_type()
        {
            // There is no filter, so every question type is returned whatever the route or
            // company.
            StringBuilder strSql = new StringBuilder();
            strSql.Append(" select ");
            strSql.Append(" a.question_type_id,");
            strSql.Append(" a.description");
            strSql.Append(" from  t_question_type a ");
            return DBManager.GetDatatable(strSql.ToString(), false, "t_question_type");
        }

        // obtiene la data de encuestas
        protected DataTable get_survey(string strRouteId, string strSystemCompanyId)
        {

            // Runs the same survey text that the other survey queries embed, so this table lists
            // exactly the surveys those queries filter on.
            return DBManager.GetDatatable(get_survey_sql(strRouteId, strSystemCompanyId), false, "t_survey");
        }
        // obtiene el sql de los grupos de encuesta
        private DataTable get_survey_x_group(string strRouteId, string strSystemCompanyId)
        {
            // Returns the group and level links of the route's surveys, matched on trimmed survey
            // and company ids.
            StringBuilder strSql = new StringBuilder();
            strSql.Append(" select ");
            strSql.Append(" #trim#(a.system_company_Id) system_company_Id,");
            strSql.Append(" #trim#(a.survey_id) survey_id,");
            strSql.Append(" a.level_id,");
            strSql.Append(" #trim#(a.group_id) group_id");
            strSql.Append(" from  ");
            strSql.Append(" t_survey_x_t_group a");
            strSql.Append(" , (");
            //Se agrega el codigo para obtener la encuesta que esta asociada a la ruta
            strSql.Append(get_survey_sql(strRouteId, strSystemCompanyId));
            strSql.Append(")  b");
            strSql.Append(" where  (#trim#(a.survey_id) = b.survey_id  and ");
            strSql.Append(" #trim#(a.system_company_Id) = b.system_company_Id) ");
            return DBManager.GetDatatable(strSql.ToString(), false, "t_survey_x_t_group");
        }
        // obtiene el sql que contiene los canales de encuesta
        protected DataTable get_survey_x_channel(string strRouteId, string strSystemCompanyId)
        {
            // The survey subquery comes first in FROM here. The order does not change the result,
            // because both conditions sit in the where clause.
            StringBuilder strSql = new StringBuilder();
            strSql.Append(" select ");
            strSql.Append(" #trim#(a.system_company_Id) system_company_Id,");
            strSql.Append(" #trim#(a.survey_id) survey_id,");
            strSql.Append(" #trim#(a.channel_id) channel_id");
            strSql.Append(" from  ");
            strSql.Append("  (");
            //Se modifica de forma que viene la encuesta que esta en la ruta
            strSql.Append(get_survey_sql(strRouteId, strSystemCompanyId));
            strSql.Append(") b");
            strSql.Append(" , t_survey_x_t_channel a");
            strSql.Append(" where  (#trim#(b.system_company_Id) = a.system_company_Id  and ");
            strSql.Append(" b.survey_id = #trim#(a.survey_id)) ");

            return DBManager.GetDatatable(strSql.ToString(), false, "t_survey_x_t_channel");
        }
        // obtiene el sql con los datos de los clientes en la encuesta
        protected virtual DataTable get_survey_x_customer(string strRouteId, string strSystemCompanyId)
        {
            // Lists the customers assigned to each of the route's surveys, with their obligatory
            // flag and date range. No date filter is applied, so links outside their range are
            // returned too. The method is virtual and can be overridden.
            StringBuilder strSql = new StringBuilder();
            strSql.Append(" select ");
            strSql.Append(" #trim#(a.survey_id) survey_id,");
            strSql.Append(" #trim#(a.system_company_Id) system_company_Id,");
            strSql.Append(" #trim#(a.customer_id) customer_id,");
            strSql.Append(" a.obligatory,");
            strSql.Append(" a.start_date,");
            strSql.Append(" a.end_date");
            strSql.Append(" from ");
            strSql.Append(" t_survey_x_customer a");
            strSql.Append(" ,( ");
            //Se modifica para poner la encuesta que realmente esta en la ruta
            strSql.Append(get_survey_sql(strRouteId, strSystemCompanyId));
            strSql.Append(" )  b");
            strSql.Append(" where  (b.system_company_Id = #trim#(a.system_company_Id)  and ");
            strSql.Append(" b.survey_id = #trim#(a.survey_id)) ");

            return DBManager.GetDatatable(strSql.ToString(), false, "t_survey_x_customer");
        }

        /// <summary>
        /// Unlike the other survey queries, this one adds an explicit route_id filter. Only the
        /// links for the requested route come back, even though the subquery already scopes the
        /// surveys.
        /// </summary>
        private DataTable get_survey_x_route(string strRouteId, string strSystemCompanyId)
        {
            StringBuilder strSql = new StringBuilder();
            strSql.Append(" select ");
            strSql.Append(" #trim#(a.system_company_Id) system_company_Id,");
            strSql.Append(" #trim#(a.survey_id) survey_id,");
            strSql.Append(" a.route_id");
            strSql.Append(" from  ");
            strSql.Append(" (");
            //Se agrega codigo para enviar la encuesta que esta realmente en la ruta                     
            strSql.Append(get_survey_sql(strRouteId, strSystemCompanyId));
            strSql.Append(" )  b");
            strSql.Append(" , t_survey_x_t_route a");
            // Both sides are wrapped in #trim# here, while the other survey queries wrap only the
            // link table's side.
            strSql.Append(" where  (#trim#(b.system_company_Id) = #trim#(a.system_company_Id)  and ");
            strSql.Append(" #trim#(b.survey_id) = #trim#(a.survey_id)) ");
            strSql.Append(" and a.route_id = '");
            strSql.Append(EscaparComillas(strRouteId));
            strSql.Append("'");
            return DBManager.GetDatatable(strSql.ToString(), false, "t_survey_x_t_route");

        }

        // obtiene las preguntas
        protected DataTable get_question(string strRouteId, string strSystemCompanyId)
        {

            return DBManager.GetDatatable(get_question_sql(strRouteId, strSystemCompanyId), false, "t_question");
        }
        // obtiene la relacion de pregunta x encuesta
        protected DataTable get_question_x_suvey(string strRouteId, string strSystemCompanyId)
        {
            // The method name has a misspelling (suvey), but the query it runs is
            // get_question_x_survey_sql. Overrides and callers must use this name as it stands.
            return DBManager.GetDatatable(get_question_x_survey_sql(strRouteId, strSystemCompanyId), false, "t_question_x_survey");
        }
        // obtiene las respuestas
        protected DataTable get_answer(string strRouteId, string strSystemCompanyId)
        {

            return DBManager.GetDatatable(get_answer_sql(strRouteId, strSystemCompanyId), false, "t_answer");
        }
        // obtiene las respuestas x preguntas
        protected DataTable get_answer_x_question(string strRouteId, string strSystemCompanyId)
        {

            return DBManager.GetDatatable(get_answer_x_question_sql(strRouteId, strSystemCompanyId), false, "t_answer_x_question");
        }
        // obtiene la relacion de condiciones de preguntas
        protected DataTable get_question_set(string strRouteId, string strSystemComapanyId)
        {

            return DBManager.GetDatatable(get_question_set_sql(strRouteId, strSystemComapanyId), false, "t_question_set");
        }

        //obtiene los datos de los usuarios
        protected virtual DataTable get_users(string strUserId)
        {
            // UNION joins two lists: the supervisors of every route whose sale_employee_id is this
            // user, and the user itself. UNION removes duplicate rows, so a user who is their own
            // supervisor appears once. If the user has no route, only their own row can come back.
            StringBuilder strSql = new StringBuilder();

            strSql.Append("  select #trim#(user_id) user_id, first_name, last_name,   #trim#(user_type) user_type, password, #trim#(locked) locked from t_user where ");
            strSql.Append("  user_id in  (select a.supervisor from t_route a where a.sale_employee_id ='" + EscaparComillas(strUserId) + "')");
            strSql.Append("  union ");
            strSql.Append("  select #trim#(user_id) user_id, first_name, last_name,   #trim#(user_type) user_type, password, #trim#(locked) locked from t_user where ");
            strSql.Append("  user_id = '" + EscaparComillas(strUserId) + "'");
            return DBManager.GetDatatable(strSql.ToString(), false, "t_user");
        }
        //obtiene los datos de los vehiculos
        protected virtual DataTable get_vehicles(string strUserId)
        {
            // Returns each vehicle assigned to any route of this user. A null status_2 is sent as
            // 'N', so the client never receives null in that column.
            StringBuilder strSql = new StringBuilder();
            strSql.Append("  select ");
            strSql.Append("  #trim#(a.vehicle_id) vehicle_id,");
            strSql.Append("  #trim#(a.system_company_Id) system_company_Id,");
            strSql.Append("  a.description,");
            strSql.Append("  a.comments ,");
            strSql.Append("  a.start_kilometrage,");
            strSql.Append("  a.current_kilometrage,");
            strSql.Append("  isnull(a.status_2, 'N') status_2");
            strSql.Append("  from t_vehicle a");
            strSql.Append("  where vehicle_id in");
            strSql.Append("  (");
            strSql.Append("  select");
            strSql.Append("  b.vehicle_id");
            strSql.Append("  from t_route b");
            strSql.Append("  where b.sale_employee_id='" + EscaparComillas(strUserId) + "'");
            strSql.Append("  )");

            return DBManager.GetDatatable(strSql.ToString(), false, "t_vehicle");
        }
        //obtiene los datos de las rutas
        protected virtual DataTable get_routes(string strUserId)
        {
            // Selects every route owned by the user, plus several computed or constant columns the
            // client expects but t_route does not hold.
            StringBuilder strSql = new StringBuilder();
            strSql.Append(" select ");
            strSql.Append(" #trim#(route_id) route_id,");
            strSql.Append(" #trim#(system_company_Id) system_company_Id,");
            strSql.Append(" #trim#(kind_id) kind_id,");
            strSql.Append(" #trim#(calendar_id) calendar_id,");
            strSql.Append(" level_id,");
            strSql.Append(" #trim#(sale_employee_id) sale_employee_id,");
            strSql.Append(" #trim#(group_id) group_id,");
            strSql.Append(" #trim#(vehicle_id) vehicle_id ,");
            strSql.Append(" #trim#(channel_id) channel_id,");
            strSql.Append(" description,");
            strSql.Append(" #trim#(supervisor) supervisor,");
            strSql.Append(" #trim#(warehouse_id) warehouse_id,");
            strSql.Append(" #trim#(#NVL#(location,'-')) location,");
            strSql.Append(" max_new_customers,");
            strSql.Append(" weeks,");
            strSql.Append(" records_hisotry,");
            strSql.Append(" average_kilometrage,");
            strSql.Append(" last_inventory_task,");
            strSql.Append(" name,");
            strSql.Append(" db_weeks,");
            strSql.Append(" discount_code,");
            // day_ended is the text from DarFechaActual followed by -1, so the database works out
            // one day before the current date. For example, if DarFechaActual yields a date
            // expression D, the column is D-1.
            strSql.Append(" " + DarFechaActual() + "-1 day_ended,");
            // status, curr_week, epin_protocol and epin_status are literals that are the same on
            // every row, not stored values.
            strSql.Append(" '2' status, ");
            strSql.Append(" epin_id ,");
            strSql.Append(" epin_telephone ,");
            strSql.Append(" MAX_CASH ");
            strSql.Append(", 0 curr_week ");
            strSql.Append(", '*888#'  epin_protocol ");
            strSql.Append(", 'a' epin_status ");
            strSql.Append(" from t_route");
            strSql.Append(" where sale_employee_id ='" + EscaparComillas(strUserId) + "'");

            return DBManager.GetDatatable(strSql.ToString(), false, "t_route");
        }
        //obtiene los datos de los mensajes
        protected virtual DataTable get_messages(string strUserId)
        {
            // Returns messages for any route of the user that are in force right now. BETWEEN
            // includes both ends, so a message whose end_date equals the current date is still
            // sent. msg_status always starts at 0.
            StringBuilder strSql = new StringBuilder();
            strSql.Append("");
            strSql.Append("  select");
            strSql.Append("  #trim#(message_id) message_id,");
            strSql.Append("  #trim#(route_id) route_id,");
            strSql.Append("  #trim#(system_company_Id) system_company_Id,");
            strSql.Append("  #trim#(customer_id) customer_id,");
            strSql.Append("  text,");
            strSql.Append("  start_date,");
            strSql.Append("  end_date,");
            strSql.Append("  message_type,");
            strSql.Append("  #trim#(doc_tye) doc_tye,");
            strSql.Append("  0 msg_status");
            strSql.Append("  from t_message");
            strSql.Append("  where route_id in");
            strSql.Append("  (");
            strSql.Append("  select");
            strSql.Append("  route_id");
            strSql.Append("  from t_route");
            strSql.Append("  where sale_employee_id = '" + EscaparComillas(strUserId) + "'");
            strSql.Append("  )");
            strSql.Append("  and " + DarFechaActual() + " between start_date");
            strSql.Append("  and end_date");

            return DBManager.GetDatatable(strSql.ToString(), false, "t_message");
        }

        /// <summary>
        /// Looks up the user's route by comparing upper-cased sale_employee_id with the upper-cased
        /// user id, so "ab12" finds a route stored as "AB12". If several routes match, only the
        /// first row returned is used. The nullable columns fall back to string.Empty through
        /// check_db_null.
        /// </summary>
        protected virtual void get_route_values(ref string strUserId, out string strRouteId, out string strSystemCompanyId, out string strDiscountCode, out string strWarehouseId, out string strLocationId, out string strSupervisor)
        {
            StringBuilder strSql = new StringBuilder();

            strSql.Append(" select route_id, system_company_Id, discount_code,warehouse_id,location, supervisor ,sale_employee_id from t_route where upper(sale_employee_id) = '" + EscaparComillas(strUserId.ToUpper()) + "'");

            DataTable myDataTable = DBManager.GetDatatable(strSql.ToString(), false, "t_route");
            if (myDataTable.Rows.Count > 0)
            {
                strRouteId = myDataTable.Rows[0]["route_id"].ToString();
                strSystemCompanyId = myDataTable.Rows[0]["system_company_Id"].ToString();
                strDiscountCode = check_db_null(myDataTable.Rows[0]["discount_code"], string.Empty).ToString();
                strWarehouseId = check_db_null(myDataTable.Rows[0]["warehouse_id"], string.Empty).ToString();
                strLocationId = check_db_null(myDataTable.Rows[0]["location"], string.Empty).ToString();
                strSupervisor = check_db_null(myDataTable.Rows[0]["supervisor"], string.Empty).ToString();
                // strUserId is passed by ref and is overwritten with the stored sale_employee_id.
                // Callers then continue with the casing kept in the database, not the casing the
                // client sent.
                strUserId = check_db_null(myDataTable.Rows[0]["sale_employee_id"], string.Empty).ToString();
            }
            else
            {
                // The int is added to a string, so the message is plain concatenation:
                // "1676ws_mobile:get_route_valuesacceso denegado!". All out parameters stay
                // unassigned, because the method leaves by throwing.
                throw new Exception(1676 + "ws_mobile:get_route_values" + "acceso denegado!");
            }
        }

        // valores de la ruta del usuario, con la ip de FactoryTalk y su puerto en lugar de la ubicacion
        protected virtual void get_route_values(ref string strUserId, out string strRouteId, out string strSystemCompanyId, out string strDiscountCode, out string strWarehouseId, out string strIpFactoryTalk, out string strPuerto, out string strSupervisor)
        {
            // First resolves the route through the six-value overload, which throws when the user
            // has no route. The route's location is read there but dropped, and ip_factory_talk
            // and puerto are returned in its place.
            string strLocationId;
            get_route_values(ref strUserId, out strRouteId, out strSystemCompanyId, out strDiscountCode, out strWarehouseId, out strLocationId, out strSupervisor);

            using (IDbConnection cn = DBManager.Factory.GetConnection())
            {
                // Unlike the rest of this class, this query passes route and company as command
                // parameters @route and @company instead of putting them into the SQL text.
                IDbCommand cmd = DBManager.Factory.GetCommand("select ip_factory_talk, puerto from t_route where route_id = @route and system_company_Id = @company", cn);
                // Each inner array is a pair: parameter name first, value second. Both pairs are
                // added to the command before the connection opens.
                foreach (var p in new[] { new[] { "@route", strRouteId }, new[] { "@company", strSystemCompanyId } })
                {
                    IDataParameter parameter = DBManager.Factory.GetParameter();
                    parameter.ParameterName = p[0];
                    parameter.Value = p[1];
                    cmd.Parameters.Add(parameter);
                }
                cn.Open();
                using (IDataReader dr = cmd.ExecuteReader())
                {
                    // Reads a single row. The route id and company come from the first lookup, and
                    // DBNull values come back as string.Empty.
                    dr.Read();
                    strIpFactoryTalk = check_db_null(dr["ip_factory_talk"], string.Empty).ToString();
                    strPuerto = check_db_null(dr["puerto"], string.Empty).ToString();
                }
            }
        }

        protected virtual DataTable get_groups()
        {
            // Returns the groups whose group_type_id is 0 or 2, sorted by level_id, for every
            // company, since no route or company filter is applied.
            StringBuilder strSql = new StringBuilder();

            strSql.Append("");
            strSql.Append("  select");
            strSql.Append("  #trim#(group_id) group_id, level_id, group_type_id, level_id_2, #trim#(parent_group) parent_group, description");
            strSql.Append("  from t_group");
            strSql.Append("  where group_type_id in (0,2)");
            strSql.Append("  order by level_id ");

            return DBManager.GetDatatable(strSql.ToString(), false, "t_group");
        }

        protected virtual DataTable get_system_company(string strSystemCompanyId)
        {
            // The company list is built by ObtenerEmpresasXRuta from the IdRuta member, not from a
            // route argument. Its text is placed inside the IN parentheses, so it must be a
            // comma-separated list of quoted ids or a subquery.
            StringBuilder strSql = new StringBuilder();
            strSql.Append("");
            strSql.Append("  select ");
            strSql.Append("  #trim#(system_company_Id) system_company_Id, level_id, group_id, ");
            strSql.Append("  description");
            strSql.Append("  from t_system_company");
            strSql.Append(" where system_company_Id in (" + ObtenerEmpresasXRuta(this.IdRuta, strSystemCompanyId) + ")");


            return DBManager.GetDatatable(strSql.ToString(), false, "t_system_company");
        }
        protected virtual DataTable get_user_x_company(string strUserId, string strSupervisorId, string strSystemCompanyId)
        {
            // Returns the 'H' role links of both the user and the supervisor for the one company.
            // If the two ids are the same, the IN list holds a duplicate value, which matches the
            // same rows only once.
            StringBuilder strSql = new StringBuilder();

            strSql.Append("");
            strSql.Append("  select  ");
            strSql.Append("  #trim#(system_company_Id) system_company_Id, #trim#(user_id) user_id, role_type, #trim#(role_id) role_id");
            strSql.Append("  from t_user_x_t_system_company");
            strSql.Append("  where user_id in ('" + EscaparComillas(strUserId) + "', '" + EscaparComillas(strSupervisorId) + "')");
            strSql.Append("  and role_type ='H'");
            strSql.Append("  and system_company_Id = '" + EscaparComillas(strSystemCompanyId) + "'");

            return DBManager.GetDatatable(strSql.ToString(), false, "t_user_x_t_system_company");
        }
        protected DataTable get_start_point()
        {
            // Returns every start point, with no route or company filter.
            return DBManager.GetDatatable("select #trim#(bar_code) bar_code, #trim#(system_company_Id) system_company_Id, descripton,   longitude, altitude from t_start_point ", false, "t_start_point");
        }
        protected DataTable DarMaxEfectivoXDia(string strIdRuta, string strIdEmpresa)
        {
            // Composes the query on the QueryBuilder from DBManager.Query. It joins the per-day
            // cash limits to the route's calendar and company, and is filtered by route id and
            // company id.
            QueryBuilder objQuery = DBManager.Query;
            objQuery.Select("d.DAY");
            objQuery.Select("d.system_company_Id");
            objQuery.Select("d.CALENDAR_ID");
            objQuery.Select("d.COMMENT");
            objQuery.Select("d.MAX_CASH");
            objQuery.From("T_MAX_CASH_X_DAY", "d");
            objQuery.From("T_ROUTE", "m");
            objQuery.WhereFieldsEqual("d.calendar_id", "m.calendar_id");
            objQuery.WhereFieldsEqual("d.system_company_Id", "m.system_company_Id");
            objQuery.Where("m.ROUTE_ID", QueryBuilder.RelOps.Equals, strIdRuta);
            objQuery.Where("m.system_company_Id", QueryBuilder.RelOps.Equals, strIdEmpresa);
            // The database, schema and table names are passed by ref to GetDataset. The first
            // table of the result is copied with DataTable.Copy, so the caller gets its own table,
            // apart from the returned DataSet.
            string strDbName = "DSEsfa";
            string strSchema = "esfaII";
            string strTable = "t_max_cash_x_day";
            return DBManager.GetDataset(ref strDbName, ref strSchema, ref strTable).Tables[0].Copy();
        }
        protected DataTable get_calendar_detail(string strRouteId, string strSystemCompanyId)
        {
            StringBuilder strsql = new StringBuilder();

            // Joins calendar days to the route through calendar_id and company, so only the days
            // of the calendar assigned to that route are returned.
            strsql.Append(" select a.day_, #trim#(a.system_company_Id) system_company_Id, #trim#(a.calendar_id) calendar_id,   a.comment_2, a.jmp_day from t_calendar_detail a , t_route b  ");
            strsql.Append(" where ");
            strsql.Append(" a.calendar_id = b.calendar_id ");
            strsql.Append(" and b.route_id = '");
            strsql.Append(EscaparComillas(strRouteId));
            strsql.Append("'");
            strsql.Append(" and b.system_company_Id = '");
            strsql.Append(EscaparComillas(strSystemCompanyId));
            strsql.Append("'");
            strsql.Append(" and a.system_company_Id = b.system_company_Id ");

            return DBManager.GetDatatable(strsql.ToString(), false, "t_calendar_detail");
        }
        protected virtual DataTable get_sale_goals_det(string strSystemCompanyId, string strRouteId)
        {

            // Builds its query on a new Cytenor.Application.eSFA.Data.DBManager instance instead
            // of the shared DBManager. The query and GetDataset both go through objQry.
            QueryBuilder objQuery;

            Cytenor.Application.eSFA.Data.DBManager objQry = new Cytenor.Application.eSFA.Data.DBManager();
            objQuery = objQry.Query;


            objQuery.Select("d.item_id");
            objQuery.Select("d.system_company_Id");
            objQuery.Select("d.route_id");
            objQuery.Select("d.sale_goal_id");
            objQuery.Select("d.item_description");
            objQuery.Select("d.family_id");
            objQuery.Select("d.family_description");
            objQuery.Select("d.flavor_id");
            objQuery.Select("d.flavor_description");
            objQuery.Select("d.brand_id");
            objQuery.Select("d.brand_description");
            objQuery.Select("d.amount");
            objQuery.Select("d.qty ");
            // curr_qty and curr_amount are constant zero columns, so every goal detail starts with
            // no progress recorded.
            objQuery.Select("0", "curr_qty");
            objQuery.Select("0", "curr_amount");
            objQuery.From("t_sale_goal_x_route_detail", "d");
            objQuery.From("T_SALE_GOAL_X_ROUTE", "r");
            objQuery.Where("d.system_company_Id", QueryBuilder.RelOps.Equals, strSystemCompanyId);
            objQuery.Where("d.route_id", QueryBuilder.RelOps.Equals, strRouteId);
            // Year 1 is what an unset DateTime holds. In that case the current time is written
            // back into DatFechaRuta, and later reads of that member see it.
            if (DatFechaRuta.Year == 1)
                DatFechaRuta = System.DateTime.Now;
            // Keeps only details whose goal is in force on DatFechaRuta, checking start_date and
            // end_date.
            objQuery.WhereBetween(DatFechaRuta, "start_date", "end_date");
            objQuery.WhereFieldsEqual("d.sale_goal_id", "r.sale_goal_id");
            objQuery.WhereFieldsEqual("d.route_id", "r.route_id");
            objQuery.WhereFieldsEqual("d.system_company_Id", "r.system_company_Id");



            string data_base = "eSFA";
            string schema = "Zendenor";
            string table = "t_sale_goal_x_route_detail";



            // Runs the composed query through GetDataset with the names passed by ref, then copies
            // its first table and returns that copy.
            DataTable myDataTable = objQry.GetDataset(ref data_base, ref schema, ref table).Tables[0].Copy();



            return myDataTable;
        }

        private DataTable get_sale_goals_x_customer(string strSystemCompanyId, string strRouteId)
        {
            // Returns the customer sales goals for customers on this route, matched through
            // t_customers_x_t_route and within the company. Only goals in force on the current
            // date count, with both ends of the range included.
            StringBuilder strSql = new StringBuilder();
            strSql.Append(" select ");
            strSql.Append(" a.sale_goal_id");
            strSql.Append(" , #trim#(a.customer_id) customer_id");
            strSql.Append(" ,#trim#(a.system_company_Id) system_company_Id ");
            strSql.Append(" , a.start_date");
            strSql.Append(" , a.end_date");
            strSql.Append(" , a.show_global ");
            strSql.Append(" , a.show_by_family");
            strSql.Append(" , a.day_qty  ");
            strSql.Append(" , a.show_by_subfamily");
            strSql.Append(" from t_sale_goal_x_customer a , t_customers_x_t_route b ");

            strSql.Append(" where  ");
            strSql.Append(" a.customer_id = b.customer_id ");
            strSql.Append(" and b.route_id = '");
            strSql.Append(EscaparComillas(strRouteId));
            strSql.Append("'");
            strSql.Append(" and a.system_company_Id = b.system_company_Id");
            strSql.Append(" and a.system_company_Id = '");
            strSql.Append(EscaparComillas(strSystemCompanyId));
            strSql.Append("'");

            strSql.Append(" and " + DarFechaActual() + "  between   a.start_date  and a.end_date ");

            return DBManager.GetDatatable(strSql.ToString(), false, "t_sale_goal_x_customer");
        }

        private DataTable get_sale_goals_x_customer_det(string strRouteId, string strSystemCompanyId)
        {
            // Joins goal details to their goal headers by company and sale_goal_id, and to the
            // route's customers through b.customer_id. Only rows for headers in force on the
            // current date are returned.
            StringBuilder strSql = new StringBuilder();
            strSql.Append(" select  ");
            strSql.Append(" #trim#(item_id) item_id");
            strSql.Append(" , #trim#(a.system_company_Id) system_company_Id");
            strSql.Append(" , #trim#(a.customer_id) customer_id");
            strSql.Append(" , a.sale_goal_id");
            strSql.Append(" , #trim#(a.item_description) item_description");
            strSql.Append(" , #trim#(a.family_id) family_id");
            strSql.Append(" , a.family_descripton");
            strSql.Append(" , #trim#(a.brand_id) brand_id");
            strSql.Append(" , a.brand_description");
            strSql.Append(" , #trim#(a.flavor_id) flavor_id");
            strSql.Append(" , a.flavor_description");
            strSql.Append(" , a.qty");
            strSql.Append(" , a.amount  ");
            strSql.Append(" , 0 curr_qty ");
            strSql.Append(" , 0 curr_amount ");
            strSql.Append(" from ");
            strSql.Append(" t_sale_goal_x_customer_detail a ");
            strSql.Append(" , t_sale_goal_x_customer b");
            strSql.Append(" , t_customers_x_t_route  c ");
            strSql.Append(" where ");
            strSql.Append(" a.system_company_Id = b.system_company_Id ");
            strSql.Append(" and b.system_company_Id = c.system_company_Id");
            strSql.Append(" and a.sale_goal_id= b.sale_goal_id");
            strSql.Append(" and b.customer_id = c.customer_id ");
            strSql.Append(" and c.route_id ='");
            strSql.Append(EscaparComillas(strRouteId));
            strSql.Append("'");
            strSql.Append(" and c.system_company_Id='");
            strSql.Append(EscaparComillas(strSystemCompanyId));
            strSql.Append("'");
            strSql.Append(" and " + DarFechaActual() + " between  b.start_date and b.end_date");

            return DBManager.GetDatatable(strSql.ToString(), false, "t_sale_goal_x_customer_detail");
        }
        private DataTable get_sale_goals(string strSystemId, string strRouteId)
        {
            // Returns the route-level goal headers for this route and company that are in force on
            // the current date. The first parameter is the company id, even though its name
            // differs from the other methods.
            StringBuilder strSql = new StringBuilder();

            strSql.Append("");
            strSql.Append("  select ");
            strSql.Append("  sale_goal_id, #trim#(route_id) route_id, #trim#(system_company_Id) system_company_Id, ");
            strSql.Append("  start_date, end_date, day_qty, ");
            strSql.Append("  show_global, show_by_family, show_by_subfamily, ");
            strSql.Append("  show_payment, payment_amount, perspective");
            strSql.Append("  from t_sale_goal_x_route");
            strSql.Append("  where ");
            strSql.Append("  route_id = '" + EscaparComillas(strRouteId) + "'");
            strSql.Append("  and system_company_Id = '" + EscaparComillas(strSystemId) + "'");
            strSql.Append(" and " + DarFechaActual() + " between start_date and end_date");
            return DBManager.GetDatatable(strSql.ToString(), false, "t_sale_goal_x_route");
        }
        protected virtual string DarEmpresasXRuta(string idRuta, string idEmpresa)
        {
            // Returns a comparison fragment that is appended right after "system_company_Id ", not
            // a value. For idEmpresa "01" it returns "='01'". An override must return a complete
            // predicate tail, such as an IN list, to widen the companies.
            return "='" + EscaparComillas(idEmpresa) + "'";
        }
        protected virtual DataTable ObtenerEmpresasPorRuta(string ruta, string empresa)
        {

            // Composes a query for the single given company on the QueryBuilder from
            // DBManager.Query, then calls the parameterless DBManager.GetDatatable.
            QueryBuilder objQuery = DBManager.Query;
            objQuery.Select("empresa.system_company_Id", "system_company_Id");
            objQuery.From("t_system_company", "empresa");
            objQuery.Where("empresa.system_company_Id", QueryBuilder.RelOps.Equals, empresa);
            return DBManager.GetDatatable();
        }


        protected virtual DataTable get_customers_x_route(string strRouteId, string strSystemCompanyId)
        {

            // Returns the route's customer assignments with visit day, week and priority. The
            // company condition comes from DarEmpresasXRuta, so an override can widen it.
            StringBuilder strSql = new StringBuilder();
            strSql.Append(" select");
            strSql.Append(" #trim#(customer_id) customer_id");
            strSql.Append(" , #trim#(route_id) route_id");
            strSql.Append(" , #trim#(system_company_Id) system_company_Id");
            strSql.Append(" , sync");
            strSql.Append(" , day_");
            strSql.Append(" , #trim#(week_) week_");
            strSql.Append(" , priority");
            strSql.Append(" , deactivate");
            strSql.Append(" , deactivate_comment");
            // attended always starts as 'N', because this table is the starting state sent to the
            // client.
            strSql.Append(",'N' attended  ");

            // date_created is the server's current date, formatted yyyy-MM-dd with the invariant
            // culture so the literal does not depend on the server's regional settings. It is sent
            // as a quoted string, not as a database date.
            strSql.Append(" , '" + System.DateTime.Now.ToString("yyyy-MM-dd", System.Globalization.CultureInfo.InvariantCulture) + "'  date_created ");


            strSql.Append(" from t_customers_x_t_route");
            strSql.Append(" where route_id ='");
            strSql.Append(EscaparComillas(strRouteId));
            strSql.Append("'");
            strSql.Append(" and system_company_Id ");
            strSql.Append(DarEmpresasXRuta(strRouteId, strSystemCompanyId));



            return DBManager.GetDatatable(strSql.ToString(), false, "t_customers_x_t_route");
        }

        /// <summary>
        /// Appends the customer select list to the caller's builder, using alias b for t_customer.
        /// The last item has no trailing comma, so the caller can append its FROM clause right
        /// after. Any override must keep that alias and that ending.
        /// </summary>
        protected virtual void ObtenerColumnasCliente(ref StringBuilder strSql)
        {

            strSql.Append("   #trim#(b.customer_id) customer_id,");
            strSql.Append("   #trim#(b.system_company_Id) system_company_Id,");
            strSql.Append("   #trim#(b.business_type_id) business_type_id,");
            strSql.Append("   b.level_id,");
            strSql.Append("   #trim#(b.group_id) group_id,");
            strSql.Append("   b.name,");
            strSql.Append("   b.company_name,");
            strSql.Append("   b.address,");
            strSql.Append("   b.zone,");
            strSql.Append("   b.colony,");
            strSql.Append("   b.village,");
            strSql.Append("   b.small_village,");
            strSql.Append("   b.canton,");
            strSql.Append("   b.phones,");
            strSql.Append("   #trim#(b.channel_id) channel_id,");
            strSql.Append("   b.credit_line,");
            strSql.Append("   b.e_mail,");
            strSql.Append("   b.mail_address,");
            strSql.Append("   b.birthday,");
            strSql.Append("   b.anniversary,");
            strSql.Append("   b.nit,");
            strSql.Append("   b.trade_name,");
            strSql.Append("   b.address2,");
            strSql.Append("   b.apply_discounts,");
            strSql.Append("   b.apply_advantages,");
            strSql.Append("   b.c_status,");
            strSql.Append("   b.warehouse_id,");
            strSql.Append("   b.c_type,");
            strSql.Append("   b.show_sale_history,");
            strSql.Append("   b.price_list,");
            strSql.Append("   b.latitude,");
            strSql.Append("   b.longitude,");
            strSql.Append("   b.contact_person,");
            strSql.Append("   b.last_atention,");
            strSql.Append("   b.fax,");
            strSql.Append("   b.discount,");
            strSql.Append("   b.cellular,");

            // new and selected are constants the client uses as flags: '0' as text and 0 as a
            // number. barcode has no alias prefix, so it must exist in only one of the joined
            // tables, or the database cannot resolve it.
            strSql.Append("   '0' new ,");
            strSql.Append("   0 selected , ");
            strSql.Append("   barcode ");

        }

        protected virtual DataTable get_customers(string strRouteId, string strSystemCompanyId)
        {

            // obtener los campos a devolver
            StringBuilder strSql = new StringBuilder();

            // Distinct removes repeats when one customer has several assignment rows on the same
            // route, for example for different days or weeks.
            strSql.Append("   select distinct ");

            //obtener las columnas de la tabla de clientes
            ObtenerColumnasCliente(ref strSql);




            // Customer rows are matched by customer_id and also by company, so a customer id
            // reused in another company is not mixed in.
            strSql.Append("   from t_customers_x_t_route a, t_customer b");
            strSql.Append("   where a.customer_id = b.customer_id");
            strSql.Append("   and a.route_id = '" + EscaparComillas(strRouteId) + "'");
            strSql.Append("   and a.system_company_Id ");
            strSql.Append(DarEmpresasXRuta(strRouteId, strSystemCompanyId));
            strSql.Append("  and b.system_company_Id = a.system_company_Id ");
            // Only customers whose c_status is '0' are sent. Assignments to customers with any
            // other status are dropped.
            strSql.Append("   and b.c_status ='0'");

            return DBManager.GetDatatable(strSql.ToString(), false, "t_customer");
        }
        #endregion
    }
}
