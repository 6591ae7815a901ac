/*
 * Builds the read-only data a route-based mobile client downloads: prices and discount lists,
 * product families, brands and flavors, taxes, currencies, series, payment data, printers,
 * privileges and priorities, plus condominium, meter and property data. Most methods build SQL
 * text by concatenation, pass each quoted value through EscaparComillas, and hand the text to
 * DBManager.GetDatatable with the name the result table must carry. The rest set up the
 * QueryBuilder taken from DBManager.Query, then read rows through a parameterless
 * DBManager.GetDatatable call and rename the table afterwards. Some selections reuse others: the
 * discount price query takes its IN list from DarListasDePrecio, and the privilege-by-priority
 * query nests the customer and route priority selections as subqueries. Date filters compare
 * against the text from DarFechaActual, and company filters are completed by fragments from
 * DarEmpresasXRuta or ObtenerEmpresasXRuta.
 */
using System;
using System.Data;
using System.Text;
using System.Web.Services;
using System.Web.Services.Description;
using System.Web.Services.Protocols;
using Cytenor.Data;

namespace EsfaServicio.WebServices {
    public partial class WsEsfaMobile38 : WsCommonService {
        /// <summary>DarInfoEPinXCliente</summary>
        [WebMethod]
        public DataTable DarInfoEPinXCliente(string strIdRuta, string strIdEmpresa) {
            // Returns the epin rows of the customers assigned to one route and company. The two
            // FROM tables are joined on customer and company, and Distinct drops repeats when a
            // customer matches the route table more than once. The rows are read through
            // GetDataset, and the first table is copied so the caller gets a table with the same
            // data that no longer belongs to that DataSet.
            QueryBuilder db = DBManager.Query;
            db.Distinct();
            db.Select("e.customer_id ");
            db.Select("e.system_company_Id ");
            db.Select("e.epin_id");
            db.Select("e.epin_telephone");
            db.Select("e.new");
            db.Select("e.sync");
            db.From("t_epin_info_x_customer", "e");
            db.From("t_customers_x_t_route", "c");
            db.WhereFieldsEqual("e.customer_id", "c.customer_id");
            db.WhereFieldsEqual("e.system_company_Id", "c.system_company_Id");
            db.Where("c.route_id", QueryBuilder.RelOps.Equals, strIdRuta);
            db.Where("c.system_company_Id", QueryBuilder.RelOps.Equals, strIdEmpresa);
            // GetDataset takes these three values by ref, which a literal cannot be passed as, so
            // they are held in locals first.
            string dbConnection = "eSFACarga";
            string dbUser = "Zendenor";
            string strTable = "t_epin_info_x_customer";
            return
                DBManager.GetDataset(ref dbConnection, ref dbUser, ref strTable).Tables[0].Copy();
        }

        /// <summary>Duplica las comillas simples de un valor que se inserta en un literal SQL.</summary>
        private static string EscaparComillas(string valor) {
            // A value such as O'Neil becomes O''Neil, which the SQL literal reads back as the
            // original text. A null input stays null, and concatenating null adds nothing, so the
            // surrounding quotes then produce an empty literal ''.
            return valor == null ? null : valor.Replace("'", "''");
        }

        #region private get

        /// <summary>get_discount_customer_price</summary>
        protected virtual DataTable get_discount_customer_price(string strDbUser, string strRouteId) {
            // Two branches joined by UNION ALL over the price rows of the route's customers. The
            // first keeps rows already in effect (effective date on or before today) and collapses
            // each group to its latest effective_date. The second keeps every future-dated row as
            // it is. The group key includes create_date and default_unit_price, so one part can
            // yield several rows. Prices of 10 on day 1 and day 5 merge into one row dated day 5,
            // while a price of 12 on day 3 gives a second row. The two date conditions are
            // complementary, so no row appears in both branches.
            string strSQL = "";
            // Unión de los precios actuales con los precios a futuro
            strSQL = strSQL + "  select";
            strSQL = strSQL + "  #trim#(a.customer_id) customer_id,";
            strSQL = strSQL + "  a.part_id,";
            strSQL = strSQL + "  #trim#(a.selling_um) selling_um,";
            strSQL = strSQL + "  a.create_date,";
            strSQL = strSQL + "  max(a.effective_date) as effective_date,";
            strSQL = strSQL + "  a.default_unit_price";
            // strDbUser is written in front of the table name as a schema prefix, unquoted and
            // unescaped, while t_customers_x_t_route is left unqualified.
            strSQL = strSQL + "  from " + strDbUser + ".esfa_customer_price_date a, t_customers_x_t_route b";
            strSQL = strSQL + "  where a.customer_id = b.customer_id";
            // The customer join matches only on customer_id and route_id.
            strSQL = strSQL + "  and b.route_id = '" + EscaparComillas(strRouteId) + "'";
            // The text from DarFechaActual is inserted unquoted inside the date marker, so it must
            // already be an expression the database accepts as a date. It is called again for the
            // second branch.
            strSQL = strSQL + "  and #TRUNC_TO_DATE#(a.effective_date)<= #TRUNC_TO_DATE#(" + DarFechaActual() + ")";
            strSQL = strSQL + "  group by  a.customer_id,";
            strSQL = strSQL + "  a.part_id,";
            strSQL = strSQL + "  a.selling_um,";
            strSQL = strSQL + "  a.create_date,        ";
            strSQL = strSQL + "  a.default_unit_price";
            strSQL = strSQL + " union all ";
            strSQL = strSQL + "  select";
            strSQL = strSQL + "  #trim#(a.customer_id) customer_id,";
            strSQL = strSQL + "  a.part_id,";
            strSQL = strSQL + "  #trim#(a.selling_um) selling_um,";
            strSQL = strSQL + "  a.create_date,";
            strSQL = strSQL + "  a.effective_date,";
            strSQL = strSQL + "  a.default_unit_price";
            strSQL = strSQL + "  from " + strDbUser + ".esfa_customer_price_date a, t_customers_x_t_route b";
            strSQL = strSQL + "  where a.customer_id = b.customer_id";
            strSQL = strSQL + "  and b.route_id = '" + EscaparComillas(strRouteId) + "'";
            strSQL = strSQL + "  and #TRUNC_TO_DATE#(a.effective_date) > #TRUNC_TO_DATE#(" + DarFechaActual() + ")";
            return DBManager.GetDatatable(strSQL, false, "t_customer_price_date");
        }
        #region provisional
        /// <summary>DarListasDePrecio</summary>
        protected virtual string DarListasDePrecio(
            string strIdListaPrecio, string strIdRuta, string strIdEmpresa) {
            // Produces a parenthesised, quoted list for an SQL IN clause. The list always starts
            // with the given code, followed by each distinct price list of the route's customers.
            // For code L1 and customer lists L2 and L3 the result is ('L1','L2','L3'). With no
            // customers it is just ('L1'), so the IN clause is never empty. A customer list equal
            // to the given code appears twice, which IN tolerates.
            StringBuilder sb = new StringBuilder();
            sb.Append("(\'");
            sb.Append(EscaparComillas(strIdListaPrecio));
            sb.Append("'");
            QueryBuilder db = DBManager.Query;
            db.Distinct();
            db.Select("c.price_list");
            db.From("T_CUSTOMER", "c");
            db.From("T_CUSTOMERS_X_T_ROUTE", "cxr");
            db.WhereFieldsEqual("c.customer_id", "cxr.customer_id");
            db.WhereFieldsEqual("cxr.system_company_Id", "c.system_company_Id");
            db.Where("cxr.route_id", QueryBuilder.RelOps.Equals, strIdRuta);
            // The rows come from the parameterless GetDatatable call made after the builder is set
            // up above. A DBNull price_list becomes an empty string through Convert.ToString and
            // adds '' to the list.
            foreach (DataRow row in DBManager.GetDatatable().Rows) {
                sb.Append(",");
                sb.Append("\'");
                sb.Append(EscaparComillas(Convert.ToString(row["price_list"])));
                sb.Append("'");
            }
            sb.Append(")");
            return sb.ToString() ;
        }

        #endregion
        /// <summary>get_discount_price_x_date</summary>
        protected virtual DataTable get_discount_price_x_date(
            string strDbUser, string strDiscountCode, string strIdEmpresa, string strIdRuta) {
            string strSQL = "";
            // The IN list is built once, before the SQL, and both branches use it, so both compare
            // against the same set of discount codes.
            string strListasPrecio = DarListasDePrecio(strDiscountCode, strIdRuta, strIdEmpresa);
            // Same split as the customer price query. Changes in effect by today are grouped to
            // their latest change_date per code, part, unit, price and status. Future changes are
            // listed one by one.
            strSQL = strSQL + "  select  ";
            strSQL = strSQL + "  a.discount_code, a.part_id , #trim#(a.selling_um) selling_um, a.default_unit_price, max(a.change_date) change_date , status";
            strSQL = strSQL + "  from " + strDbUser + ".esfa_discount_price_date a";
            strSQL = strSQL + "  where #TRUNC_TO_DATE#(a.change_date) < = #TRUNC_TO_DATE#(" + DarFechaActual() + ")";
            strSQL = strSQL + " and a.discount_code in "+ strListasPrecio;
            strSQL = strSQL + " group by a.discount_code, a.part_id , a.selling_um, a.default_unit_price , status ";
            strSQL = strSQL + "  union all ";
            strSQL = strSQL + "  select          ";
            strSQL = strSQL + "  a.discount_code, a.part_id , #trim#(a.selling_um) selling_um, a.default_unit_price, a.change_date, status";
            strSQL = strSQL + "  from " + strDbUser + ".esfa_discount_price_date a";
            strSQL = strSQL + "  where #TRUNC_TO_DATE#(a.change_date) >  #TRUNC_TO_DATE#(" + DarFechaActual() + ")";
            strSQL = strSQL + "  and a.discount_code in "+ strListasPrecio;
            return DBManager.GetDatatable(strSQL, false, "t_discount_price_date");
        }

        /// <summary>get_families</summary>
        protected virtual DataTable get_families(
            string strDbUser, string strDiscountCode, string strLocationId, string strWarehouseId) {
            // Lists the distinct product families whose products appear both in the discount price
            // rows for strDiscountCode and in the product-by-location rows for the given location
            // and warehouse. Location and warehouse are trimmed before escaping, so a null in
            // either throws before any SQL runs; the discount code is escaped but not trimmed. The
            // arguments here come in the order discount code, location, warehouse, while
            // get_brands and get_flavors take the warehouse before the location.
            StringBuilder strSQL = new StringBuilder();
            strSQL.Append("  select distinct ");
            strSQL.Append("  #trim#(c.familia_id) family_id ,");
            strSQL.Append("  c.familia_dsc description");
            strSQL.Append(" from ");
            strSQL.Append(strDbUser);
            strSQL.Append(".esfa_producto c");
            strSQL.Append("  where c.producto_id in ");
            strSQL.Append(" (select distinct b.part_id from ");
            strSQL.Append(strDbUser);
            strSQL.Append(".esfa_discount_price_date b,  ");
            strSQL.Append(strDbUser);
            strSQL.Append(
                ".esfa_producto_x_ubicacion a where a.location_id = \'" + EscaparComillas(strLocationId.Trim()) + "\'     and a.warehouse_id = \'" +
                EscaparComillas(strWarehouseId.Trim()) + "\'     and a.part_id = b.part_id ");
            strSQL.Append("  and b.discount_code = \'" + EscaparComillas(strDiscountCode) + "\')");
            return DBManager.GetDatatable(strSQL.ToString(), false, "t_family");
        }

        /// <summary>get_brands</summary>
        protected virtual DataTable get_brands(
            string strDbUser, string strDiscountCode, string strWarehouseId, string strLocationId) {
            // Uses the same product filter as get_families, one level down. Each row carries both
            // the family and brand ids, so a brand found under two families gives two rows.
            StringBuilder strSQL = new StringBuilder();
            strSQL.Append("  select distinct ");
            strSQL.Append("  #trim#(c.familia_id) family_id ,");
            strSQL.Append("  #trim#(c.marca_id) brand_id,");
            strSQL.Append("  c.marca_dsc description");
            strSQL.Append(" from ");
            strSQL.Append(strDbUser);
            strSQL.Append(".esfa_producto c");
            strSQL.Append("  where c.producto_id in ");
            strSQL.Append(" (select distinct b.part_id from ");
            strSQL.Append(strDbUser);
            strSQL.Append(".esfa_discount_price_date b,  ");
            strSQL.Append(strDbUser);
            strSQL.Append(
                ".esfa_producto_x_ubicacion a where a.location_id = \'" + EscaparComillas(strLocationId.Trim()) + "\'     and a.warehouse_id = \'" +
                EscaparComillas(strWarehouseId.Trim()) + "\'     and a.part_id = b.part_id ");
            strSQL.Append("  and b.discount_code = \'" + EscaparComillas(strDiscountCode) + "\')");
            return DBManager.GetDatatable(strSQL.ToString(), false, "t_brand");
        }
        /// <summary>get_flavors</summary>
        protected virtual DataTable get_flavors(
            string strDbUser, string strDiscountCode, string strWarehouseId, string strLocationId) {
            // Adds the flavor id under family and brand, with the same product filter. Distinct
            // applies to the whole id triple plus the description, so each row places a flavor
            // within its family and brand.
            StringBuilder strSQL = new StringBuilder();
            strSQL.Append("  select distinct");
            strSQL.Append("  #trim#(c.familia_id) family_id ,");
            strSQL.Append("  #trim#(c.marca_id) brand_id,");
            strSQL.Append("  #trim#(c.sabor_id) flavor_id,");
            strSQL.Append("  c.sabor_dsc description");
            strSQL.Append(" from ");
            strSQL.Append(strDbUser);
            strSQL.Append(".esfa_producto c");
            strSQL.Append("  where c.producto_id in ");
            strSQL.Append(" (select distinct b.part_id from ");
            strSQL.Append(strDbUser);
            strSQL.Append(".esfa_discount_price_date b,  ");
            strSQL.Append(strDbUser);
            strSQL.Append(
                ".esfa_producto_x_ubicacion a where a.location_id = \'" + EscaparComillas(strLocationId.Trim()) + "\'     and a.warehouse_id = \'" +
                EscaparComillas(strWarehouseId.Trim()) + "\'     and a.part_id = b.part_id ");
            strSQL.Append("  and b.discount_code = \'" + EscaparComillas(strDiscountCode) + "\')");
            return DBManager.GetDatatable(strSQL.ToString(), false, "t_flavor");
        }

        /// <summary>get_taxes</summary>
        protected virtual DataTable get_taxes() {
            // Returns the unlocked taxes (locked = '0') already in effect by today, for every
            // company; no route or company condition narrows it.
            string strSQL = "";
            strSQL = strSQL + "  select ";
            strSQL = strSQL + "  #trim#(tax_id) tax_id, #trim#(system_company_Id) system_company_Id, description, ";
            strSQL = strSQL + "  rate, effective_date, category, ";
            strSQL = strSQL + "  account, #trim#(locked) locked, amount";
            strSQL = strSQL + "  from t_tax";
            strSQL = strSQL + " where #TRUNC_TO_DATE#(effective_date) <= #TRUNC_TO_DATE#(" + DarFechaActual() + ") ";
            strSQL = strSQL + "  and locked ='0'";
            return DBManager.GetDatatable(strSQL, false, "t_tax");
        }

        /// <summary>get_taxes_x_customers</summary>
        protected DataTable get_taxes_x_customers(string strSystemComapanyId, string strRouteId) {
            // Links each route customer to its taxes and keeps only taxes that are unlocked and in
            // effect by today. The tax, the customer link and the route link must all agree on
            // company.
            string strSQL = "";
            strSQL = strSQL + "  select distinct ";
            strSQL = strSQL + "  #trim#(b.tax_id) tax_id, #trim#(b.customer_id) customer_id, #trim#(b.system_company_Id) system_company_Id";
            strSQL = strSQL + "  from t_tax a, t_tax_x_t_customer b , t_customers_x_t_route c";
            strSQL = strSQL + "  where a.tax_id = b.tax_id";
            strSQL = strSQL + "  and a.system_company_Id = b.system_company_Id";
            strSQL = strSQL + "  and b.customer_id = c.customer_id";
            strSQL = strSQL + "  and b.system_company_Id = c.system_company_Id";
            strSQL = strSQL + "  and c.route_id ='" + EscaparComillas(strRouteId) + "'";
            // The fragment from DarEmpresasXRuta is appended straight after the column name, so it
            // must supply the whole comparison, operator included.
            strSQL = strSQL + "  and c.system_company_Id " + DarEmpresasXRuta(strRouteId, strSystemComapanyId);
            strSQL = strSQL + "  and #TRUNC_TO_DATE#(a.effective_date) <= #TRUNC_TO_DATE#(" + DarFechaActual() + ") ";
            strSQL = strSQL + "  and a.locked ='0'";
            return DBManager.GetDatatable(strSQL, false, "t_tax_x_t_customer");
        }

        /// <summary>get_currency_x_system_company</summary>
        protected DataTable get_currency_x_system_company(string strSystemCompanyId) {
            // Returns one company's currency assignments with the default_ flag of each, skipping
            // assignments whose currency is locked.
            string strSQL = "";
            strSQL = strSQL + "  select ";
            strSQL = strSQL + "  #trim#(a.currency_id) currency_id, #trim#(a.system_company_Id) system_company_Id, a.default_";
            strSQL = strSQL + "  from t_currency_x_t_system_company a , t_currency b ";
            strSQL = strSQL + "  where ";
            strSQL = strSQL + "  b.currency_id = a.currency_id ";
            strSQL = strSQL + "  and system_company_Id ='" + EscaparComillas(strSystemCompanyId) + "'";
            strSQL = strSQL + " and b.locked ='0' ";
            return DBManager.GetDatatable(strSQL, false, "t_currency_x_t_system_company");
        }
        /// <summary>get_currencies</summary>
        protected DataTable get_currencies() {
            // Returns every unlocked currency with its decimals, rounding and printed code, for
            // all companies.
            string strSQL = "";
            strSQL = strSQL + "  select ";
            strSQL = strSQL + "  #trim#(currency_id) currency_id, #trim#(user_id2) user_id2, #trim#(user_id) user_id, ";
            strSQL = strSQL + "  name, #trim#(locked) locked, decimals, ";
            strSQL = strSQL + "  printed_code, rounding";
            strSQL = strSQL + "  from t_currency  where locked ='0'";
            return DBManager.GetDatatable(strSQL, false, "t_currency");
        }

        /// <summary>get_series</summary>
        protected virtual DataTable get_series(string strRouteId, string strSystemCompanyId) {
            // Returns the full document-series rows assigned to the route. The join uses serie_id,
            // serie_type and company together, so a series id reused under another type or company
            // does not match.
            string strSQL = "";
            strSQL = strSQL + "  select";
            strSQL = strSQL + "  #trim#(a.serie_id) serie_id,";
            strSQL = strSQL + "  #trim#(a.serie_type) serie_type,";
            strSQL = strSQL + "  #trim#(a.system_company_Id) system_company_Id,";
            strSQL = strSQL + "  a.name,";
            strSQL = strSQL + "  a.initial_number,";
            strSQL = strSQL + "  a.next_number,";
            strSQL = strSQL + "  a.last_number,";
            strSQL = strSQL + "  a.prefix_string,";
            strSQL = strSQL + "  a.suffix_string,";
            strSQL = strSQL + "  a.remark,";
            strSQL = strSQL + "  #trim#(a.locked) locked,";
            strSQL = strSQL + "  a.year_end_closing,";
            strSQL = strSQL + "  a.company_name1,";
            strSQL = strSQL + "  a.company_name2,";
            strSQL = strSQL + "  a.address,";
            strSQL = strSQL + "  a.phones,";
            strSQL = strSQL + "  a.nit,";
            strSQL = strSQL + "  a.resolution_number,";
            strSQL = strSQL + "  a.resolution_date,";
            strSQL = strSQL + "  a.patente";
            strSQL = strSQL + "  from t_serie a , t_serie_x_t_route b";
            strSQL = strSQL + "  where a.serie_id = b.serie_id";
            strSQL = strSQL + "  and b.route_id ='" + EscaparComillas(strRouteId) + "'";
            // The company condition follows directly after the closing quote of the route literal,
            // and its operator comes from DarEmpresasXRuta.
            strSQL = strSQL + "and b.system_company_Id ";
            strSQL = strSQL + DarEmpresasXRuta(strRouteId, strSystemCompanyId);
            strSQL = strSQL + " and b.SERIE_TYPE = a.SERIE_TYPE ";
            strSQL = strSQL + " and b.system_company_Id = a.system_company_Id ";
            return DBManager.GetDatatable(strSQL, false, "t_serie");
        }

        /// <summary>get_series_x_route</summary>
        protected virtual DataTable get_series_x_route(string strRouteId, string strSystemCompanyId) {
            // Returns only the route-to-series links for the route, with the company condition
            // taken from DarEmpresasXRuta.
            string strSQL = "";
            strSQL = strSQL + "  select";
            strSQL = strSQL + "  #trim#(a.serie_type) serie_type, #trim#(a.serie_id) serie_id, #trim#(a.route_id) route_id, #trim#(a.system_company_Id) system_company_Id";
            strSQL = strSQL + "  from t_serie_x_t_route a";
            strSQL = strSQL + "  where a.system_company_Id " + DarEmpresasXRuta(strRouteId, strSystemCompanyId);
            strSQL = strSQL + "  and a.route_id ='" + EscaparComillas(strRouteId) + "'";
            return DBManager.GetDatatable(strSQL, false, "t_serie_x_t_route");
        }
        /// <summary>get_payment_method</summary>
        protected DataTable get_payment_method(string strSystemCompanyId) {
            // Returns the payment methods of exactly one company, with their minimum and maximum
            // amounts and ledger account.
            string strSQL = "";
            strSQL = strSQL + "  select";
            strSQL = strSQL + "  #trim#(a.payment_method_id) payment_method_id,";
            strSQL = strSQL + "  #trim#(a.system_company_Id) system_company_Id,";
            strSQL = strSQL + "  #trim#(a.default_bank) default_bank,";
            strSQL = strSQL + "  a.description,";
            strSQL = strSQL + "  a.minumum_amount,";
            strSQL = strSQL + "  a.maximum_amount,";
            strSQL = strSQL + "  a.glaccount";
            strSQL = strSQL + "  from t_payment_method a";
            strSQL = strSQL + "  where a.system_company_Id = '" + EscaparComillas(strSystemCompanyId) + "'";
            return DBManager.GetDatatable(strSQL, false, "t_payment_method");
        }
        /// <summary>get_banks</summary>
        protected DataTable get_banks(string strSystemCompanyId, string idRuta = "") {
            // Builds the company condition with DarEmpresasXRuta from idRuta, which is an empty
            // string when the caller gives no route. Only unlocked banks are kept.
            string strSQL = "";
            strSQL = strSQL + "  select";
            strSQL = strSQL + "  #trim#(a.bank_id) bank_id, #trim#(a.system_company_Id) system_company_Id, a.name, #trim#(a.locked) locked, a.description,wildcard";
            strSQL = strSQL + "  from t_bank a";
            strSQL = strSQL + "  where a.system_company_Id ";
            strSQL = strSQL + DarEmpresasXRuta(idRuta,strSystemCompanyId);
            strSQL = strSQL + "  and a.locked ='0'";
            return DBManager.GetDatatable(strSQL, false, "t_bank");
        }

        /// <summary>get_fc_rate</summary>
        protected virtual DataTable get_fc_rate(string strSystemCompanyId) {
            // Returns the company's exchange rates dated today or later, compared at day precision
            // through the #TRUNC_TO_DATE# marker.
            string strSQL = "";
            strSQL = strSQL + "  select";
            strSQL = strSQL + "  a.rate_date, #trim#(a.system_company_Id) system_company_Id, #trim#(a.currency_id) currency_id, #trim#(a.user_id) user_id, a.rate";
            strSQL = strSQL + "  from t_fc_rate a";
            strSQL = strSQL + "  where system_company_Id = '" + EscaparComillas(strSystemCompanyId) + "'";
            strSQL = strSQL + " and #TRUNC_TO_DATE#(rate_date) >= #TRUNC_TO_DATE#(" + DarFechaActual() + ")  ";
            return DBManager.GetDatatable(strSQL, false, "t_fc_rate");
        }

        /// <summary>get_credit_card</summary>
        protected virtual DataTable get_credit_card(string strSystemCompanyId) {
            // Returns every credit card row, with no filter of any kind.
            string strSQL = "select credit_card, description from t_credit_card ";
            return DBManager.GetDatatable(strSQL, false, "t_credit_card");
        }

        /// <summary>get_non_sale_reasons</summary>
        protected virtual DataTable get_non_sale_reasons(string strSystemCompanyId) {
            // Returns all unlocked non-sale reasons, for every company.
            string strSQL = "";
            strSQL = strSQL + "  select";
            strSQL = strSQL + "  reason_id, #trim#(system_company_Id) system_company_Id, description,#trim#(locked) locked";
            strSQL = strSQL + "  from t_non_sale_reason";
            strSQL = strSQL + "  where locked ='0'";
            return DBManager.GetDatatable(strSQL, false, "t_non_sale_reason");
        }
        /// <summary>get_print_x_route</summary>
        protected DataTable get_print_x_route(string strRouteId, string strSystemCompanyId) {
            // Returns the printer settings assigned to the route and company, sorted by default_
            // in descending order.
            StringBuilder sb = new StringBuilder();
            sb.Append(" select ");
            sb.Append(" t.print_id print_id, #trim#(t.system_company_Id) system_company_Id, #trim#(t.comm) comm, ");
            sb.Append(" t.baund, t.databits, t.stopdb, ");
            sb.Append(" t.parity, t.hshake , t.default_,t.sleep_time ,t.buffer_size,#trim#(t.carry_return) carry_return ");
            sb.Append(" from t_print t , t_print_x_route b ");
            sb.Append(" where b.route_id=\'" + EscaparComillas(strRouteId) + "\'");
            sb.Append(" and b.system_company_Id = \'" + EscaparComillas(strSystemCompanyId) + "\'");
            sb.Append(" and b.system_company_Id= t.system_company_Id");
            sb.Append(" and b.print_id = t.print_id order by default_ desc ");
            DataTable dtable = DBManager.GetDatatable(sb.ToString(), false, "t_print");
            // After loading, the first row is set to default_ = 'Y' in the returned table only.
            // The client therefore always sees a default printer when at least one is assigned,
            // and the other rows keep their stored value. With two rows both marked N, the first
            // becomes Y. An empty result is returned unchanged.
            if (dtable.Rows.Count>0) {
                dtable.Rows[0]["default_"] = "Y";
            }
            return dtable;
        }
        /// <summary>get_business_type</summary>
        protected DataTable get_business_type(string strSystemCompanyId) {
            // The company list from ObtenerEmpresasXRuta is wrapped in parentheses for IN, so it
            // must return comma-separated quoted ids. The route comes from IdRuta, not from a
            // parameter.
            string strSQL = "";
            strSQL = strSQL + "  select";
            strSQL = strSQL + "  #trim#(business_type_id) business_type_id, #trim#(system_company_Id) system_company_Id, name, description";
            strSQL = strSQL + "  from t_business_type";
            strSQL = strSQL + "  where system_company_Id in  (" + ObtenerEmpresasXRuta(IdRuta, strSystemCompanyId) + ")";
            return DBManager.GetDatatable(strSQL, false, "t_business_type");
        }
        
        /// <summary>get_privileges</summary>
        protected DataTable get_privileges() {
            // Returns the privilege rows of class 'H'. Each row carries its parent_id and
            // item_seq.
            string strSQL = "";
            strSQL = strSQL + "  select";
            strSQL = strSQL + "  #trim#(privilege_id) privilege_id,";
            strSQL = strSQL + "  class,";
            strSQL = strSQL + "  description,";
            strSQL = strSQL + "  #trim#(parent_id) parent_id ,";
            strSQL = strSQL + "  item_seq,";
            strSQL = strSQL + "  #trim#(type) type,";
            strSQL = strSQL + "  name,";
            strSQL = strSQL + "  navegate,";
            strSQL = strSQL + "  control_id";
            strSQL = strSQL + "  from t_privilege a";
            strSQL = strSQL + "  where class= \'H\'";
            return DBManager.GetDatatable(strSQL, false, "t_privilege");
        }
        /// <summary>get_priv_role</summary>
        protected virtual DataTable get_priv_role(
            string strUserId, string strSupervisorId, string strSystemCompanyId) {
            // Returns the class 'H' role privileges of the user and of the supervisor within the
            // company; the two halves differ only in the user id. UNION, unlike UNION ALL, drops
            // rows the halves share, so a privilege both hold through the same role appears once.
            // The join to t_user only requires the user to exist there.
            string strSQL = "";
            strSQL = strSQL + "  select";
            strSQL = strSQL + "  #trim#(a.privilege_id) privilege_id, #trim#(a.role_id) role_id, #trim#(a.system_company_Id) system_company_Id, a.role_type";
            strSQL = strSQL + "  from t_priv_x_role a , t_user b, t_user_x_t_system_company c";
            strSQL = strSQL + "  where a.role_type =\'H\'";
            strSQL = strSQL + "  and b.user_id = c.user_id";
            strSQL = strSQL + "  and c.system_company_Id =\'" + EscaparComillas(strSystemCompanyId) + "\'";
            strSQL = strSQL + "  and c.role_type = a.role_type";
            strSQL = strSQL + "  and c.role_id = a.role_id";
            strSQL = strSQL + "  and c.user_id= \'" + EscaparComillas(strUserId) + "\'";
            strSQL = strSQL + "  union";
            strSQL = strSQL + "  select";
            strSQL = strSQL + "  #trim#(a.privilege_id) privilege_id, #trim#(a.role_id) role_id, #trim#(a.system_company_Id) system_company_Id, a.role_type";
            strSQL = strSQL + "  from t_priv_x_role a , t_user b, t_user_x_t_system_company c";
            strSQL = strSQL + "  where a.role_type =\'H\'";
            strSQL = strSQL + "  and b.user_id = c.user_id";
            strSQL = strSQL + "  and c.system_company_Id =\'" + EscaparComillas(strSystemCompanyId) + "\'";
            strSQL = strSQL + "  and c.role_type = a.role_type";
            strSQL = strSQL + "  and c.role_id = a.role_id";
            strSQL = strSQL + "  and c.user_id= \'" + EscaparComillas(strSupervisorId) + "\'";
            return DBManager.GetDatatable(strSQL, false, "t_priv_x_role");
        }

        /// <summary>get_priority_x_route_select</summary>
        private string get_priority_x_route_select(ref string strRouteId, ref string strSystemCompanyId) {
            // Returns SQL text rather than data, so it can run on its own or be nested as a
            // subquery. A route gets priorities from three sources: direct assignment, the route's
            // channel, and the route's group and level together. UNION merges the three and drops
            // repeats. The ref parameters are only read.
            StringBuilder sb = new StringBuilder();
            sb.Length = 0;
            sb.Append(" select distinct #trim#(a.route_id) route_id , #trim#(a.priority_id) priority_id ,#trim#(a.system_company_Id) system_company_Id from  t_priority_x_t_route  a ");
            sb.Append(" where a.route_id = \'" + EscaparComillas(strRouteId) + "\'");
            sb.Append(" and a.system_company_Id =\'" + EscaparComillas(strSystemCompanyId) + "\'");
            sb.Append(" union");
            sb.Append(" select distinct #trim#(b.route_id) route_id , #trim#(a.priority_id) priority_id, #trim#(a.system_company_Id) system_company_Id   from t_priority_x_t_channel a, t_route b ");
            sb.Append(" where b.route_id = \'" + EscaparComillas(strRouteId) + "\'");
            sb.Append(" and  b.system_company_Id =\'" + EscaparComillas(strSystemCompanyId) + "\'");
            sb.Append(" and  a.channel_id = b.channel_id ");
            sb.Append(" and a.system_company_Id  = b.system_company_Id");
            sb.Append(" union");
            sb.Append(" select distinct #trim#(b.route_id) route_id , #trim#(a.priority_id) priority_id, #trim#(a.system_company_Id) system_company_Id from t_priority_x_t_group a, t_route b ");
            sb.Append(" where  b.route_id =\'" + EscaparComillas(strRouteId) + "\'");
            sb.Append(" and b.system_company_Id =\'" + EscaparComillas(strSystemCompanyId) + "\'");
            sb.Append(" and a.group_id = b.group_id ");
            sb.Append(" and a.level_id = b.level_id");
            sb.Append(" and a.system_company_Id = b.system_company_Id");
            return sb.ToString();
        }


        /// <summary>get_priorities_x_route</summary>
        private DataTable get_priorities_x_route(ref string strRouteId, ref string strSystemCompanyId) {
            // Runs the route priority SQL and names the result t_priority_x_t_route.
            return DBManager.GetDatatable(get_priority_x_route_select(ref strRouteId, ref strSystemCompanyId), false, "t_priority_x_t_route");
        }

        /// <summary>get_priority_x_customers_select</summary>
        private string get_priority_x_customers_select(ref string strRouteId, ref string strSystemCompanyId) {
            // SQL text for the priorities of each customer on the route within the given company,
            // one row per priority and customer. It runs alone and is also nested in the privilege
            // query.
            StringBuilder strSQL = new StringBuilder();
            /*dependiendo de los clientes que tenga la ruta, y sus empresas , selecciona prioridades de clientes.  */
            strSQL.Append(" select ");
            strSQL.Append(" distinct ");
            strSQL.Append(" #trim#(t.priority_id) priority_id, ");
            strSQL.Append(" #trim#(t.customer_id) customer_id, ");
            strSQL.Append(" #trim#(t.system_company_Id) system_company_Id");
            strSQL.Append(" from t_priority_x_t_customers t , t_customers_x_t_route c");
            strSQL.Append(" where ");
            strSQL.Append(" c.customer_id = t.customer_id");
            strSQL.Append(" and c.system_company_Id = t.system_company_Id");
            strSQL.Append(" and c.route_id =\'" + EscaparComillas(strRouteId) + "\'");
            strSQL.Append(" and c.system_company_Id =\'" + EscaparComillas(strSystemCompanyId) + "\'");
            return strSQL.ToString();
        }
        /// <summary>get_priorities_x_customers</summary>
        private DataTable get_priorities_x_customers(ref string strRouteId, ref string strSystemCompanyId) {
            return DBManager.GetDatatable(get_priority_x_customers_select(ref strRouteId, ref strSystemCompanyId), false, "t_priority_x_t_customers");
        }

        /// <summary>get_priority_x_t_sec_privilege_select</summary>
        private string get_priority_x_t_sec_privilege_select(
            ref string strRouteId, ref string strSystemCompanyId) {
            // Keeps only the privileges whose priority occurs both among the route's customers and
            // among the route's own priorities, by nesting the two selections above as derived
            // tables y and z. If customers give P1 and P2 and the route gives P2 and P3, only the
            // privileges of P2 come back. priority_id passes through #trim# here just as in the
            // nested selections, so both sides are compared in the same form.
            StringBuilder strSQL = new StringBuilder();
            /*selecciona Los privilegios de acuerdo a las prioridades seleccionadas */
            strSQL.Append(" select ");
            strSQL.Append(" #trim#(t.priority_id) priority_id, #trim#(t.privilege_id) privilege_id, #trim#(t.system_company_Id) system_company_Id,");
            strSQL.Append("   t.priority");
            strSQL.Append(" from t_priority_x_t_sec_privilege t");
            strSQL.Append(" where ");
            strSQL.Append(" system_company_Id = \'" + EscaparComillas(strSystemCompanyId) + "\'");
            strSQL.Append(" and  #trim#(t.priority_id) in ( select priority_id from (");
            strSQL.Append(get_priority_x_customers_select(ref strRouteId, ref strSystemCompanyId));
            strSQL.Append(" ) y ) ");
            strSQL.Append(" and  #trim#(t.priority_id) in ( select priority_id from (");
            strSQL.Append(get_priority_x_route_select(ref strRouteId, ref strSystemCompanyId));
            strSQL.Append("  ) z ) ");
            return strSQL.ToString();
        }

        /// <summary>get_priority_x_t_sec_privilege</summary>
        private DataTable get_priority_x_t_sec_privilege(
            ref string strRouteId, ref string strSystemCompanyId) {
            // Runs the combined privilege SQL; both nested selections receive the same route and
            // company.
            return DBManager.GetDatatable(get_priority_x_t_sec_privilege_select(ref strRouteId, ref strSystemCompanyId),
                             false, "t_priority_x_t_sec_privilege");
        }
        #endregion

        /// <summary>TestDos</summary>
        [WebMethod(EnableSession = false)]
        [SoapDocumentMethod("http://tempuri.org/TestDos", RequestNamespace = "http://tempuri.org/", ResponseNamespace = "http://tempuri.org/", Use = SoapBindingUse.Literal, ParameterStyle = SoapParameterStyle.Wrapped)]
        public DataTable TestDos() {
            // Exposes the meter-reading selection as a web method, with fixed route and company
            // arguments.
            return DarLecturaContadorCondominio("HH3", "PRIRAREN");
        }
        #region DarContadorCondominio
        /// <summary>DarCondominio</summary>
        private DataTable DarCondominio(string strIdRuta, string strIdEmpresa) {
            // Returns the condominium linked to the route through T_ROUTE.condominium_id.
            // TableName is set after loading, as in the other condominium methods.
            QueryBuilder db = DBManager.Query;
            db.Select("cdm.condo_id");
            db.Select("cdm.name");
            db.Select("cdm.price_list");
            db.Select("cdm.cost_center");
            db.Select("cdm.cubic_meters");
            db.Select("cdm.common_area_cubic_meters");
            db.Select("cdm.meter_variation_individual_counter");
            db.Select("cdm.meter_variation_global_counter");
            db.Select("cdm.water_treatment_percentage ");
            db.Select("cdm.due_date");
            db.Select("cdm.system_company_id");
            db.From("T_CONDOMINIUM", "cdm");
            db.From("T_ROUTE", "rte");
            db.WhereFieldsEqual("cdm.condo_id", "rte.condominium_id");
            db.Where("rte.ROUTE_ID", QueryBuilder.RelOps.Equals, strIdRuta);
            db.Where("rte.SYSTEM_COMPANY_ID", QueryBuilder.RelOps.Equals, strIdEmpresa);
            DataTable dtable = DBManager.GetDatatable();
            dtable.TableName = "T_CONDOMINIUM";
            return dtable;
        }
        /// <summary>DarContadorCondominio</summary>
        private DataTable DarContadorCondominio(string strIdRuta, string strIdEmpresa) {
            // Lists the meters of the route's condominium, joined meter to condominium to route.
            QueryBuilder db = DBManager.Query;
            db.Select("cte.condo_id");
            db.Select("cte.meter_id");
            db.Select("cte.meter_type");
            db.Select("cte.install_date");
            db.Select("cte.initial_measurement");
            db.Select("cte.correction_measurement");
            db.Select("cte.state_id");
            db.From("T_CONDO_METER", "cte");
            db.From("T_CONDOMINIUM", "cdm");
            db.From("T_ROUTE", "rte");
            db.WhereFieldsEqual("cte.condo_id", "cdm.condo_id");
            db.WhereFieldsEqual("cdm.condo_id", "rte.condominium_id");
            db.Where("rte.ROUTE_ID", QueryBuilder.RelOps.Equals, strIdRuta);
            db.Where("rte.SYSTEM_COMPANY_ID", QueryBuilder.RelOps.Equals, strIdEmpresa);
            DataTable dtable = DBManager.GetDatatable();
            dtable.TableName = "T_CONDO_METER";
            return dtable;
        }

        /// <summary>DarLecturaContadorCondominio</summary>
        private DataTable DarLecturaContadorCondominio(string strIdRuta, string strIdEmpresa) {            
        	// Reads every historical reading of the route's condominium meters and limits the
        	// history to at most ten readings per meter.
        	QueryBuilder db = DBManager.Query;
            db.Select("chm.condo_id");
            db.Select("chm.year");
            db.Select("chm.month");
            db.Select("chm.lecture_date");
            db.Select("chm.lecture_id");
            db.Select("chm.meter_id");
            db.Select("chm.initial_measurement");
            db.Select("chm.final_measurement");
            db.Select("chm.consumption");
            db.From("T_CONDO_HISTORICAL_MEASUREMENT", "chm");
		    db.From("T_CONDOMINIUM", "cdm");
		    db.From("T_ROUTE", "rte");
		    db.WhereFieldsEqual("chm.condo_id", "cdm.condo_id");
		    db.WhereFieldsEqual("cdm.condo_id", "rte.condominium_id");
		    db.Where("rte.ROUTE_ID", QueryBuilder.RelOps.Equals, strIdRuta);
		    db.Where("rte.SYSTEM_COMPANY_ID", QueryBuilder.RelOps.Equals, strIdEmpresa);
            // The sort puts each meter's rows together, newest year and month first, which the
            // ten-per-meter loop below depends on.
            db.OrderBy("chm.meter_id");
            db.OrderBy("chm.year", QueryBuilder.SortDirection.Descendig);
            db.OrderBy("chm.month", QueryBuilder.SortDirection.Descendig);
		    DataTable dtable= DBManager.GetDatatable();
            // Copy followed by Rows.Clear gives an empty table with the same columns, ready to
            // take the rows that are kept.
            DataTable dtableLast = dtable.Copy();            
            dtableLast.Rows.Clear();
            dtable.TableName = "T_CONDO_HISTORICAL_MEASUREMENT";
            dtableLast.TableName = "T_CONDO_HISTORICAL_MEASUREMENT";
            // se toman los ultimos 10 n registros
            if (dtable.Rows.Count > 10) {
                string idmeter = dtable.Rows[0]["meter_id"].ToString();
                int num = 0;
                // Counts rows per meter and resets the count whenever meter_id changes. If meter A
                // has 12 readings and meter B has 3, the total of 15 passes the check, and 10 + 3
                // = 13 rows are kept, dropping A's two oldest readings.
                for (int j = 0; j < dtable.Rows.Count; j++) {
                    if (idmeter != dtable.Rows[j]["meter_id"].ToString()) {
                        idmeter = dtable.Rows[j]["meter_id"].ToString();
                        num = 0;
                    }
                    if (num < 10) {
                        // ItemArray copies the values into a new row of dtableLast, because a
                        // DataRow already in one table cannot be added to another.
                        dtableLast.Rows.Add(dtable.Rows[j].ItemArray);
                    }
                    ++num;
                }
                return dtableLast;
            } else
                return dtable;
        }
        
        /// <summary>DarInmueble</summary>
        private DataTable DarInmueble(string strIdRuta, string strIdEmpresa) {
            // Returns the properties linked to the route's condominium, joining property, the
            // property-route link, condominium and route. Only the route id and company on rte
            // filter the rows.
            QueryBuilder db = DBManager.Query;
            db.Select("pro.property_id");
            db.Select("pro.type");
            db.Select("pro.subtype");
            db.Select("pro.condo_id");
            db.Select("pro.identifier");
            db.From("T_PROPERTY", "pro");
            db.From("T_PROPERTY_X_T_ROUTE", "pxr");
            db.From("T_CONDOMINIUM", "cdm");
            db.From("T_ROUTE", "rte");
            db.WhereFieldsEqual("pro.property_id", "pxr.property_id");
            db.WhereFieldsEqual("pxr.condo_id", "cdm.condo_id");
            db.WhereFieldsEqual("cdm.condo_id", "rte.condominium_id");
            db.Where("rte.ROUTE_ID", QueryBuilder.RelOps.Equals, strIdRuta);
            db.Where("rte.SYSTEM_COMPANY_ID", QueryBuilder.RelOps.Equals, strIdEmpresa);
            DataTable dtable = DBManager.GetDatatable();
            dtable.TableName = "T_PROPERTY";
            return dtable;
        }
        
        /// <summary>DarTipoInmueble</summary>
        private DataTable DarTipoInmueble(string strIdRuta, string strIdEmpresa) {
            // Reads every property type; no condition is added to the builder.
            QueryBuilder db = DBManager.Query;            
            db.Select("prt.property_type_id");
            db.Select("prt.name");
            db.Select("prt.cost_center");
            db.From("T_PROPERTY_TYPE", "prt");            
            DataTable dtable = DBManager.GetDatatable();
            dtable.TableName = "T_PROPERTY_TYPE";
            return dtable;
        }

        #endregion        
    }
}
