/*
 * Extends WsEsfaMobile38 by overriding how the tax and non-sale reason tables are queried and how
 * the filter and product packages fill a DataSet passed by reference. The filter package adds four
 * tables built from IdEmpresa and IdRuta. The product package first adds a tax-to-item link table
 * for the current company, then lets the base class add its own tables.
 */
namespace EsfaServicio.WebServices
{
    using System.Data;
    using System.Web.Services;
    using Cytenor.Data;

    [WebService(Namespace = "http://tempuri.org/")]
    [WebServiceBinding(ConformsTo = WsiProfiles.BasicProfile1_1)]
    [System.ComponentModel.ToolboxItem(false)]
	public class WsEsfaMobile4_1Cr : WsEsfaMobile38
    {
		/// <summary>
		/// Reads the tax-to-item links for the current company only. The table is named
		/// t_tax_x_t_item so it can be found by that name in the DataSet.
		/// </summary>
		protected DataTable ObtenerImpuestosPorProducto()
		{
            Cytenor.Data.DBManager manager = (Cytenor.Data.DBManager)DBManager;
            QueryBuilder q = manager.Query;
            q.Select("tax_id");
            q.Select("item_id");
            q.Select("system_company_id");
            q.From("t_tax_x_t_item");
            q.Where("system_company_id", QueryBuilder.RelOps.Equals, IdEmpresa);

            DataTable dt = manager.GetDatatable(-1);
            dt.TableName = "t_tax_x_t_item";
			return dt;
		}
        
        protected override void ObtenerPaqueteFiltros(ref DataSet ds)
		{
			DataTable dtNonSaleReasons =	get_non_sale_reasons(IdEmpresa);
            DataTable dtPrintPagare = 		get_print_x_route(IdRuta, IdEmpresa);
    		DataTable dtBusinessTypes = 	get_business_type(IdEmpresa);
			DataTable dtCrSincronizacionAutomatica = DarSincronizacionAutomatica(IdEmpresa);
			ds.Tables.Add(dtNonSaleReasons);
            ds.Tables.Add(dtPrintPagare);
			ds.Tables.Add(dtBusinessTypes);
			ds.Tables.Add(dtCrSincronizacionAutomatica);
		}
    	
        protected override DataTable get_taxes()
        {
			string sqlQuery = "";
            sqlQuery += "  select ";
            sqlQuery += "  #trim#(tax_id) tax_id, #trim#(system_company_Id) system_company_Id, description, ";
            sqlQuery += "  rate, effective_date, category, ";
            sqlQuery += "  account, #trim#(locked) locked, amount, desde, defaultMonto, hasta";
            sqlQuery += "  from t_tax";
			// Keeps only unlocked taxes whose effective date, truncated to the day, is not after
			// today. This way, a tax dated later in the current day still counts.
			sqlQuery += " where #TRUNC_TO_DATE#(effective_date) <= #TRUNC_TO_DATE#(" + DarFechaActual() + ") ";
            sqlQuery += "  and locked ='0'";

            return DBManager.GetDatatable(sqlQuery, false, "t_tax", -1);
        }	

		protected override void ObtenerPaqueteProducto(ref DataSet ds)
		{
            DataTable dtProduct = ObtenerImpuestosPorProducto();
		    ds.Tables.Add(dtProduct);
            // The link table is added before the tables that the base package adds, so it comes
            // first in the DataSet.
            base.ObtenerPaqueteProducto(ref ds);
		}
        
        
		protected override DataTable get_non_sale_reasons(string str_system_company_id)
        {
			string sqlQuery = "";
            sqlQuery += "  select";
            sqlQuery += "  reason_id, #trim#(system_company_id) system_company_id, description,#trim#(locked) locked,#trim#(kind_id) kind_id";
            sqlQuery += "  from t_non_sale_reason";
            sqlQuery += "  where locked ='0'";

            return DBManager.GetDatatable(sqlQuery, false, "t_non_sale_reason", -1);
		}
	}
}
