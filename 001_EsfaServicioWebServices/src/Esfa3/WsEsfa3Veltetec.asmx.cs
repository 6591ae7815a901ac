/*
 * Adds three discount tables to the base price list package, after the base tables. The first
 * holds per-customer discounts for the route's customers. The second holds date-ranged discounts
 * for the route user's salesperson. The third holds volume price tiers for each customer
 * department, read from tables in other databases through three-part names. Values are escaped
 * with EscaparTexto before they go into the SQL text.
 */
using System.Linq;
using System.Web;
using System.Web.Services;
using System.Data;
using System.Text;
using EsfaServicio.WebServices.Esfa3;
using System.Data.OleDb;
using System.Configuration;

namespace EsfaServicio.WebServices.Esfa3
{
    /// <summary>
    /// Descripción breve de WsEsfa3Veltetec
    /// </summary>
    [WebService(Namespace = "http://tempuri.org/")]
    [WebServiceBinding(ConformsTo = WsiProfiles.BasicProfile1_1)]
    [System.ComponentModel.ToolboxItem(false)]
    public class WsEsfa3Veltetec : WsEsfa3 
    {
        private static string EscaparTexto(string valor)
        {
            return valor == null ? null : valor.Replace("'", "''");
        }
        protected override void ObtenerPaqueteListaPrecio(ref DataSet ds)
        {
            

            base.ObtenerPaqueteListaPrecio(ref ds);
            ds.Tables.Add(ObtenerDescXCliente());
            ds.Tables.Add(ObtenerDescXFecha());
            ds.Tables.Add(ObtenerDescXVol());
        }

        /// <summary>
        /// Discounts for customers linked to IdRuta. The outer select has no DISTINCT, so repeated
        /// T_CUSTOMER_DISCOUNT rows are kept.
        /// </summary>
        protected DataTable ObtenerDescXCliente()
        {
            StringBuilder sb = new StringBuilder();

            sb.Append(" select");
            sb.Append(" dxv.ITEM_CODE,");
            sb.Append(" dxv.CARD_CODE,");
            sb.Append(" dxv.PRICE,");
            sb.Append(" dxv.DISCOUNT");
            sb.Append(" FROM T_CUSTOMER_DISCOUNT dxv");
            sb.Append(" where dxv.CARD_CODE in");
            sb.Append(" (select");
            sb.Append(" distinct(cxr.CUSTOMER_ID)");
            sb.Append(" from T_CUSTOMERS_X_T_ROUTE cxr");
            sb.Append(" where cxr.ROUTE_ID =");
            sb.Append(" '" + EscaparTexto(IdRuta) + "')");

            DataTable dtDescuentoXCliente =
                        DBManager.GetDatatable(sb.ToString(), false, "T_CUSTOMER_DISCOUNT");


            return dtDescuentoXCliente;
        }

        /// <summary>
        /// slp_code is compared with "=" to a subquery. If no T_USER row matches IdUsuarioRuta, the
        /// result is empty. If more than one row matches, the database rejects the query and
        /// GetDatatable fails.
        /// </summary>
        protected DataTable ObtenerDescXFecha()
        {
            StringBuilder sb = new StringBuilder();

            sb.Append(" SELECT distinct ITEM_CODE, CARD_CODE, PRICE, DISCOUNT, FROM_DATE, TO_DATE ");
            sb.Append(" FROM T_DATES_DISCOUNT where slp_code = (select vendedor_id from T_USER where USER_ID = '" + EscaparTexto(IdUsuarioRuta) + "') ");


            DataTable dtDescuentoXCliente =
                        DBManager.GetDatatable(sb.ToString(), false, "T_DATES_DISCOUNT");


            return dtDescuentoXCliente;
        }


        /// <summary>
        /// Takes the departments of the route's customers for the company in app setting
        /// EMPRESALKM, joins their price lists, quantity tiers and article prices, and keys each
        /// row by T_ITEM brand_id, which is exposed as item_id. GROUP BY removes duplicate tiers,
        /// and rows are sorted by department, item and amount. The setting is inserted unquoted, so
        /// when it is missing the text reads "Empresa =  and" and the query fails.
        /// </summary>
        protected DataTable ObtenerDescXVol()
        {
            StringBuilder sb = new StringBuilder();


            sb.Append(" select ti.brand_id item_id, OCRD.Departamento department, LP.CantidadDel amount, LPA.PrecioLista price from ");
            sb.Append(" (select Departamento from ");
            sb.Append(" (select * from DbCorporacion.dbo.vw_OCRD OCRD Where OCRD.Empresa = " + System.Configuration.ConfigurationManager.AppSettings["EMPRESALKM"] + " and CardCode in  ");
            sb.Append(" ((select distinct cxr.CUSTOMER_ID from eSFAlaky.dbo.T_CUSTOMERS_X_T_ROUTE cxr ");
            sb.Append(" where cxr.ROUTE_ID = '" + EscaparTexto(IdRuta) + "'))) depto group by Departamento) OCRD ");
            sb.Append(" inner join DbCorporacion.dbo.tbl_ListaPreciosDepartamentos PLD on OCRD.Departamento = PLD.Departamento ");
            sb.Append(" inner join DbCorporacion.dbo.tbl_ListaPrecios LP on PLD.id = LP.id ");
            sb.Append(" inner join eSFA_InterfaceBRIBEREN.dbo.[vw_Lista_Precios_Articulos] LPA on LP.id = LPA.idLista ");
            sb.Append(" inner join eSFAlaky.dbo.T_ITEM TI on LPA.CODIGO = TI.item_id ");
            sb.Append(" group by TI.brand_id, OCRD.Departamento, LP.CantidadDel, LPA.PrecioLista ");
            sb.Append(" order by department, item_id, amount ");


            DataTable dtDescuentoXCliente =  DBManager.GetDatatable(sb.ToString(), false, "T_VOLUME_DISCOUNT");


            return dtDescuentoXCliente;

        }





    }
}
