/*
 * Verifies one service's refusal of the initial load, which arrives as a SOAP fault. It then
 * checks the package for price list, filters, privileges, surveys and promos. A dated price row
 * must add to the route's prices, and a route-level config must override the company value. Each
 * survey property linked to a customer must come back as a survey-customer row. No t_promo result
 * may appear even though promos are requested.
 */
using System.Data;
using System.Linq;
using Xunit;

namespace EsfaServicio.Tests.Customers
{
    public class WsEsfa3RaTests
    {
        const string Svc = "WsEsfa3Ra";

        [Fact]
        public void Initial_route_is_refused_and_the_package_sends_every_dated_price_route_configs_and_property_surveys_but_no_promos()
        {
            var r = Esfa3Kit.NewRoute();
            var customers = Esfa3Kit.Customers(r);
            var items = Esfa3Kit.Products(r);
            // This dated price row for items[0] has its own unit, change date and rate.
            Db.Exec("insert into esfa_discount_price_date(discount_code, part_id, selling_um, default_unit_price, change_date, rate) values ('" + r.PriceList + "', '" + items[0] + "', 'UN', 12, '2025-06-01', 3)");
            string kept = Db.NewId("CFG"), routed = Db.NewId("CFG"), survey = Db.NewId("S");
            // kept has only a company value; routed has a company value and a route value.
            Db.Exec("insert into t_config(system_company_id, item_id, value) values ('" + r.Company + "', '" + kept + "', 'company')");
            Db.Exec("insert into t_config(system_company_id, item_id, value) values ('" + r.Company + "', '" + routed + "', 'company')");
            Db.Exec("insert into t_config_x_route(system_company_id, route_id, item_id, value) values ('" + r.Company + "', '" + r.Id + "', '" + routed + "', 'route')");
            Db.Exec("insert into t_survey(system_company_id, survey_id, name, start_date, end_date) values ('" + r.Company + "', '" + survey + "', 's', '2000-01-01', '2100-01-01')");
            Db.Exec("insert into t_survey_x_t_route(system_company_id, route_id, survey_id) values ('" + r.Company + "', '" + r.Id + "', '" + survey + "')");
            foreach (var c in customers)
                Db.Exec("insert into t_survey_x_property(system_company_id, survey_id, property_id, obligatory) values ('" + r.Company + "', '" + survey + "', '" + c + "', 'Y')");

            // Here the refusal is read from a SOAP fault rather than from a result table.
            Assert.Contains("Licencia no valida", Esfa3Kit.InitialRouteFault(Svc, r));

            var ds = Esfa3Kit.Package(Svc, r, "price_list", "filters", "privileges", "surveys", "promos");
            Esfa3Kit.NoErrors(ds);
            // items[0] appears twice because of the extra dated row; items[1] appears once. The
            // statuses are checked in that same row order.
            Assert.Equal(new[] { items[0], items[0], items[1] }, Esfa3Kit.Column(ds, "t_discount_price_date", "part_id"));
            Assert.Equal(new[] { "1", "1", "3" }, Esfa3Kit.Column(ds, "t_discount_price_date", "status"));
            var config = ds.Tables["T_CONFIG"].Rows.Cast<DataRow>().Where(x => (string)x["ITEM_ID"] == kept || (string)x["ITEM_ID"] == routed)
                .OrderBy(x => (string)x["ITEM_ID"] == kept ? 0 : 1).Select(x => (string)x["VALUE"]);
            // Returns the company value for kept but the route value for routed, so a route entry
            // replaces the company entry for the same item.
            Assert.Equal(new[] { "company", "route" }, config.ToArray());
            Assert.Equal(customers, Esfa3Kit.Column(ds, "t_survey_x_customer", "customer_id"));
            Assert.Contains(r.User, Esfa3Kit.Column(ds, "t_user", "user_id"));
            // Promos are requested, but the result rows must list no t_promo set.
            Assert.DoesNotContain(ds.Tables["t_result"].Rows.Cast<DataRow>(), x => (string)x["set_name"] == "t_promo");
        }
    }
}
