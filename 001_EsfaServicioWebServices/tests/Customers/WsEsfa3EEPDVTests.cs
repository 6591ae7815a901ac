/*
 * Tests for the WsEsfa3EEPDV endpoint. Each test seeds rows keyed by ids from Db.NewId. It then
 * calls the service over SOAP, or builds the route package in process through the nested Behind
 * subclass. The SOAP get_initial_route is expected to fault at the licence check, so the route
 * builder is reached only through Behind. xUnit makes a new instance per test, so the id fields,
 * and the rows Seed writes with them, differ in every test.
 */
using System;
using System.Data;
using System.Linq;
using EsfaServicio.WebServices.Esfa3;
using Xunit;
using static EsfaServicio.Tests.Customers.Esfa3Kit;

namespace EsfaServicio.Tests.Customers
{
    public class WsEsfa3EEPDVTests
    {
        /// <summary>The class the endpoint serves, with its route builder (behind the licence check) open.</summary>
        class Behind : WsEsfa3EEPDV
        {
            /// <summary>
            /// Assigns company, route, user, supervisor and route date straight onto the instance.
            /// Then it lets ObtenerPaqueteRuta add its tables to a fresh DataSet passed by
            /// reference.
            /// </summary>
            public DataSet Route(string company, string route, string user)
            {
                IdEmpresa = company; IdRuta = route; IdUsuarioRuta = user; IdSupervisor = "S"; DatFechaRuta = DateTime.Now;
                var ds = new DataSet();
                ObtenerPaqueteRuta(ref ds);
                return ds;
            }
        }

        /// <summary>
        /// u is seeded as the handheld user ('H') and u2 as the office user ('O'). s2 gets answer
        /// exceptions but is never linked to the route.
        /// </summary>
        string c = Db.NewId("C"), r = Db.NewId("R"), u = Db.NewId("U"), u2 = Db.NewId("U"), s1 = Db.NewId("S"), s2 = Db.NewId("S");

        /// <summary>A route with one of two surveys, each with answer exceptions; a handheld user and an office user.</summary>
        void Seed()
        {
            Db.Exec($"insert into t_system_company(system_company_id, description, user_db) values ('{c}', 'EEPDV', 'esfa.dbo')");
            Db.Exec($"insert into t_route(system_company_id, route_id, sale_employee_id, warehouse_id, location, discount_code, supervisor) values ('{c}', '{r}', '{u}', 'W', 'L', '1', 'S')");
            Db.Exec($"insert into t_user(user_id, first_name, user_type) values ('{u}', 'Ana', 'H'), ('{u2}', 'Beto', 'O')");
            Db.Exec($"insert into t_survey_x_t_route(system_company_id, route_id, survey_id) values ('{c}', '{r}', '{s1}')");
            Db.Exec($"insert into t_question_x_answer_exception(system_company_id, survey_id, question_id, answer_id) values ('{c}', '{s1}', 'Q1', 'A1'), ('{c}', '{s1}', 'Q2', 'A2'), ('{c}', '{s2}', 'Q1', 'A1')");
        }


        [Fact]
        public void Get_initial_route_stops_at_the_licence_check_with_a_fault()
        {
            Seed();
            // After the operation name come parameter name and value pairs. The handheld id is
            // fresh, so it has no licence on the route.
            var fault = Soap.Call("WsEsfa3EEPDV", "get_initial_route", "strUserId", u, "strPassword", "x", "strHhId", Db.NewId("HH"));
            Assert.Equal("Fault", fault.Name.LocalName);
            Assert.Contains("get_route_values Licencia no valida para el dispositivo en la ruta " + r, fault.Element("faultstring").Value);
        }

        [Fact]
        public void Get_package_finds_the_route_by_its_id_and_sends_its_surveys_answer_exceptions_and_the_handheld_users()
        {
            Seed();
            // The calling user is not the route's, yet the route is still found by its id r.
            var ds = GetPackage("WsEsfa3EEPDV", "someone-else", Db.NewId("HH"), r, c, "surveys", "privileges");
            Assert.DoesNotContain("ERR", Col(ds.Tables["t_result"], "result_type"));
            // The table may hold rows of other tests, so only this company's rows are checked; the
            // expected pairs are sorted to match.
            var ex = ds.Tables["T_QUESTION_X_ANSWER_EXCEPTION"].Rows.Cast<DataRow>().Where(x => x["SYSTEM_COMPANY_ID"].ToString() == c);
            Assert.Equal(new[] { "Q1A1", "Q2A2" }, ex.Select(x => x["QUESTION_ID"].ToString() + x["ANSWER_ID"]).OrderBy(x => x));
            Assert.All(ex, x => Assert.Equal(s1, x["SURVEY_ID"]));
            var users = Col(ds.Tables["t_user"], "user_id");
            Assert.Contains(u, users);
            Assert.DoesNotContain(u2, users);
        }

        [Fact]
        public void Route_package_sends_the_route_as_not_started_with_yesterday_as_last_day_and_no_calendar()
        {
            Seed();
            InProcess.Context();
            var ds = new Behind().Route(c, r, u);
            var route = ds.Tables["t_route"].Rows[0];
            Assert.Equal(r, route["route_id"]);
            // Expected: status "2", week 0, and yesterday as the last day. A run on a Wednesday
            // expects Tuesday's date. No calendar detail table is sent.
            Assert.Equal("2", route["status"]);
            Assert.Equal("0", route["curr_week"].ToString());
            Assert.Equal(DateTime.Today.AddDays(-1), ((DateTime)route["day_ended"]).Date);
            Assert.False(ds.Tables.Contains("t_calendar_detail"));
        }
    }
}
