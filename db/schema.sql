-- The product's schema for the SQL Server stand-in (PostgreSQL dialect).
-- Loaded by stubs/TdsServer/start.sh after stubs/TdsServer/builtins.sql, into schema dbo
-- (search_path is dbo, public). The schema is dropped and recreated on every start,
-- so plain CREATE statements are fine here.
-- Unquoted names fold to lower case in PostgreSQL; the TDS server reports column names
-- back to the client as they are spelled here (or in the querying statement).
SET search_path = dbo, public;
CREATE SCHEMA IF NOT EXISTS fel;

CREATE TABLE dbo.af_estado (
    canceled varchar(10),
    code varchar(100),
    createdate timestamp(3),
    createtime numeric,
    datasource varchar(255),
    docentry numeric,
    loginst varchar(255),
    name varchar(255),
    object varchar(255),
    transfered varchar(255),
    updatedate timestamp(3),
    updatetime numeric,
    usersign varchar(255)
);

CREATE TABLE dbo.af_ubicacion (
    canceled varchar(10),
    code varchar(100),
    createtime numeric,
    datasource varchar(255),
    docentry numeric,
    loginst varchar(255),
    name varchar(255),
    object varchar(255),
    transfered varchar(255),
    updatedate timestamp(3),
    updatetime numeric,
    usersign varchar(255)
);

CREATE TABLE dbo.calendario (
    fecha timestamp(3),
    ruta varchar(255),
    semana numeric
);

CREATE TABLE dbo.d_solicitud_d (
    docentry numeric,
    u_cardcode varchar(255)
);

CREATE TABLE dbo.d_solicitud_e (
    docentry numeric,
    u_cod_empleado varchar(255)
);

CREATE TABLE dbo.esfa_customer_price_date (
    create_date timestamp(3),
    customer_id varchar(100),
    default_unit_price numeric,
    effective_date timestamp(3),
    part_id varchar(100),
    selling_um varchar(255)
);

CREATE TABLE dbo.esfa_discount_price (
    discount_code varchar(100),
    name varchar(255)
);

CREATE TABLE dbo.esfa_discount_price_date (
    change_date timestamp(3),
    default_unit_price numeric,
    discount_code varchar(100),
    part_id varchar(100),
    rate numeric,
    region varchar(255),
    selling_um varchar(255),
    status varchar(10)
);

CREATE TABLE dbo.esfa_producto (
    bar_code varchar(100),
    cod_caja varchar(255),
    cod_envase varchar(255),
    costo varchar(255),
    credit_line varchar(255),
    familia_dsc text,
    familia_id varchar(100),
    familia_ldsc varchar(255),
    imagen varchar(255),
    marca_dsc text,
    marca_id varchar(100),
    pro_total_dsc text,
    pro_total_id numeric,
    producto_dsc text,
    producto_id varchar(100),
    producto_ldsc varchar(255),
    sabor_dsc text,
    sabor_id varchar(100),
    serial varchar(255),
    std2_familia_dsc text,
    std2_familia_id varchar(100),
    std2_familia_ldsc varchar(255),
    std2_marca_dsc text,
    std2_marca_id varchar(100),
    stock_um varchar(255)
);

CREATE TABLE dbo.esfa_producto_ventas (
    bar_code varchar(100),
    cod_caja varchar(255),
    cod_envase varchar(255),
    costo varchar(255),
    credit_line varchar(255),
    familia_dsc text,
    familia_id varchar(100),
    familia_ldsc varchar(255),
    imagen varchar(255),
    marca_dsc text,
    marca_id varchar(100),
    pro_total_dsc text,
    pro_total_id numeric,
    producto_dsc text,
    producto_id varchar(100),
    producto_ldsc varchar(255),
    sabor_dsc text,
    sabor_id varchar(100),
    serial varchar(255),
    std2_familia_dsc text,
    std2_familia_id varchar(100),
    std2_familia_ldsc varchar(255),
    std2_marca_dsc text,
    std2_marca_id varchar(100),
    stock_um varchar(255)
);

CREATE TABLE dbo.esfa_producto_x_ubicacion (
    discount_code varchar(100),
    is_commited numeric,
    location_id varchar(100),
    part_id varchar(100),
    qty numeric,
    route_id varchar(100),
    warehouse_id varchar(255)
);

CREATE TABLE dbo.esfa_producto_x_ubicacion_x_ruta (
    item_id varchar(100),
    location varchar(255),
    qty numeric,
    route_id varchar(100),
    warehouse_id varchar(100)
);

CREATE TABLE dbo.esfa_t_familia (
    familia_dsc text,
    familia_id varchar(100)
);

CREATE TABLE dbo.esfa_t_marca (
    familia_id varchar(100),
    marca_dsc text,
    marca_id varchar(100)
);

CREATE TABLE dbo.esfa_t_sabor (
    familia_id varchar(100),
    marca_id varchar(100),
    sabor_dsc text,
    sabor_id varchar(100)
);

CREATE TABLE dbo.esfa_ubicaciones_bodega (
    system_company_id varchar(100),
    warehouse_des varchar(255),
    warehouse_id varchar(100)
);

CREATE TABLE dbo.gt_movbodd (
    account_id varchar(100),
    anula_autorizado varchar(10),
    anula_cantidad numeric,
    anula_razon varchar(255),
    anula_tr_date_d timestamp(3),
    anula_tr_date_o timestamp(3),
    anula_tr_id_d varchar(255),
    anula_tr_id_o varchar(255),
    approved_qty numeric,
    generado varchar(255),
    linea varchar(255),
    location_d varchar(255),
    location_o varchar(255),
    no_doc numeric,
    part_id varchar(100),
    pending_id_d varchar(255),
    pending_id_o varchar(255),
    req_qty numeric,
    sede varchar(255),
    selling_um varchar(255),
    status varchar(10),
    tipo_doc varchar(255),
    transaction_date_d timestamp(3),
    transaction_date_o timestamp(3),
    transaction_id_d varchar(255),
    transaction_id_o varchar(255),
    us_qty numeric,
    warehouse_d varchar(255),
    warehouse_o varchar(255)
);

CREATE TABLE dbo.gt_movbode (
    account_id varchar(100),
    autorizado varchar(10),
    customer_id varchar(100),
    descripcion text,
    esfa_doc_num numeric,
    esfa_series varchar(100),
    fecha timestamp(3),
    generado varchar(255),
    invoice_id varchar(100),
    no_doc numeric,
    req_date timestamp(3),
    req_status varchar(10),
    sede varchar(255),
    status varchar(255),
    tipo_doc varchar(255),
    user_id varchar(100),
    user_name varchar(255)
);

CREATE TABLE dbo.gt_movbode_status (
    generado varchar(255),
    no_doc numeric,
    req_status varchar(10),
    sede varchar(255),
    tipo_doc varchar(255)
);

CREATE TABLE dbo.gt_movbods (
    cantidad numeric,
    no_doc numeric,
    part_id varchar(100),
    serie varchar(100)
);

CREATE TABLE dbo.hana_af_estado (
    canceled varchar(10),
    code varchar(100),
    createdate timestamp(3),
    createtime numeric,
    datasource varchar(255),
    docentry numeric,
    loginst varchar(255),
    name varchar(255),
    object varchar(255),
    transfered varchar(255),
    updatedate timestamp(3),
    updatetime numeric,
    usersign varchar(255)
);

CREATE TABLE dbo.hana_af_ubicacion (
    canceled varchar(10),
    code varchar(100),
    createtime numeric,
    datasource varchar(255),
    docentry numeric,
    loginst varchar(255),
    name varchar(255),
    object varchar(255),
    transfered varchar(255),
    updatedate timestamp(3),
    updatetime numeric,
    usersign varchar(255)
);

CREATE TABLE dbo.hana_nit (
    cardcode varchar(255),
    cardname varchar(255),
    u_direccion varchar(255),
    u_nit varchar(255)
);

CREATE TABLE dbo.hana_ohem (
    dept varchar(255),
    email varchar(255),
    empid varchar(255),
    firstname varchar(255),
    lastname varchar(255),
    middlename varchar(255),
    sex varchar(255),
    userid varchar(255)
);

CREATE TABLE dbo.hana_sbov_hh_activosfijos (
    codigogrupo varchar(255),
    itemcode varchar(255),
    itemname varchar(255),
    nombregrupo varchar(255)
);

CREATE TABLE dbo.hana_targets (
    avance numeric,
    meta numeric,
    tipo varchar(255),
    vendedor_codigo varchar(255)
);

CREATE TABLE dbo.i_customers (
    code varchar(100),
    pricelistcode numeric
);

CREATE TABLE fel.i_felconfiguration (
    code varchar(100),
    routecode varchar(255),
    value varchar(255)
);

CREATE TABLE dbo.i_hiddenkeys (
    code varchar(100),
    value varchar(255)
);

CREATE TABLE dbo.i_prc_adjustmentdetail (
    adjustmentcode varchar(255),
    salegroupcode varchar(255),
    sublistcode varchar(255)
);

CREATE TABLE dbo.i_prc_adjustmentheadline (
    calcbase varchar(255),
    code varchar(100),
    indicator varchar(255),
    manual varchar(10)
);

CREATE TABLE dbo.i_prc_adjustmentrange (
    adjustmentcode varchar(255),
    customercode varchar(100),
    finaldate timestamp(3),
    finalquantity numeric,
    initialquantity numeric,
    sublistcode varchar(255),
    value numeric
);

CREATE TABLE dbo.i_prc_pricelistdetail (
    price numeric,
    pricelistcode numeric,
    productcode varchar(100)
);

CREATE TABLE dbo.i_prc_pricelistdetailanalysisacount (
    codeline varchar(255),
    customercode varchar(100),
    pricelistcode numeric
);

CREATE TABLE dbo.i_rutasgeneradas (
    modalidadruta varchar(100),
    routecode varchar(255)
);

CREATE TABLE dbo.i_users (
    routecode varchar(255)
);

CREATE TABLE dbo.i_visitsequence (
    customercode varchar(100),
    routecode varchar(255)
);

CREATE TABLE dbo.item_x_warehouse (
    id varchar(100)
);

CREATE TABLE dbo.ocry (
    code varchar(100),
    name varchar(255)
);

CREATE TABLE dbo.olct (
    code varchar(100),
    location varchar(255)
);

CREATE TABLE dbo.owhs (
    building varchar(255),
    city varchar(255),
    country varchar(255),
    location varchar(255),
    street varchar(255),
    taxoffice varchar(255),
    whscode varchar(100)
);

CREATE TABLE dbo.part_units_conv (
    conversion_factor numeric,
    from_um varchar(255),
    part_id varchar(100),
    to_um varchar(255)
);

CREATE TABLE dbo.sbov_hh_activosfijos (
    barcode varchar(255),
    codigo_grupo varchar(255),
    department_code varchar(100),
    employee_code varchar(100),
    item_code varchar(100),
    item_name varchar(255),
    location_code varchar(100),
    nombre_grupo varchar(255),
    sub_location_code varchar(100)
);

CREATE TABLE dbo.t_account (
    account_id varchar(100),
    bank_id varchar(100),
    description text,
    system_company_id varchar(100),
    type varchar(100),
    wildcard varchar(255)
);

CREATE TABLE dbo.t_account_x_t_route (
    account_id varchar(100),
    bank_id varchar(100),
    route_id varchar(100),
    system_company_id varchar(100),
    type varchar(100)
);

CREATE TABLE dbo.t_action_group (
    action_group_id varchar(100),
    condition_group_id varchar(100),
    description text,
    promo_id varchar(100),
    system_company_id varchar(100)
);

CREATE TABLE dbo.t_action_group_detail (
    action_group_id varchar(100),
    action_type_id varchar(100),
    brand_description text,
    brand_id varchar(100),
    family_description text,
    family_id varchar(100),
    flavor_description text,
    flavor_id varchar(100),
    item_description text,
    item_id varchar(100),
    item_level varchar(255),
    item_type varchar(100),
    line_number numeric,
    max_value numeric,
    min_value numeric,
    plus_value numeric,
    promo_id varchar(100),
    system_company_id varchar(100),
    value varchar(255)
);

CREATE TABLE dbo.t_action_range_detail (
    action_group_id varchar(100),
    line_number numeric,
    promo_id varchar(100),
    system_company_id varchar(100),
    value varchar(255)
);

CREATE TABLE dbo.t_address_x_customer (
    address text,
    customer_id varchar(100),
    group_id varchar(100),
    latitude numeric,
    level_id varchar(100),
    longitude numeric,
    name varchar(255),
    slp_code varchar(100),
    system_company_id varchar(100),
    zip_code varchar(100),
    zone varchar(255)
);

CREATE TABLE dbo.t_answer (
    system_company_id varchar(100),
    answer_id varchar(100),
    description text,
    user_define varchar(10),
    PRIMARY KEY (system_company_id, answer_id)
);

CREATE TABLE dbo.t_answer_x_question (
    answer_id varchar(100),
    question_id varchar(100),
    system_company_id varchar(100)
);

CREATE TABLE dbo.t_authorization_codes (
    route_id varchar(100),
    status_2 numeric,
    system_company_id varchar(100)
);

CREATE TABLE dbo.t_automatic_sync (
    option_id varchar(100),
    system_company_id varchar(100)
);

CREATE TABLE dbo.t_bank (
    system_company_id varchar(100),
    bank_id varchar(100),
    description text,
    locked varchar(10),
    name varchar(255),
    wildcard varchar(255),
    PRIMARY KEY (system_company_id, bank_id)
);

CREATE TABLE dbo.t_business_type (
    business_type_id varchar(100),
    description text,
    name varchar(255),
    system_company_id varchar(100)
);

CREATE TABLE dbo.t_calendar_detail (
    calendar_id varchar(100),
    comment_2 text,
    day_ varchar(255),
    jmp_day varchar(255),
    system_company_id varchar(100)
);

CREATE TABLE dbo.t_condition_group (
    condition_group_id varchar(100),
    description text,
    group_type varchar(100),
    promo_id varchar(100),
    system_company_id varchar(100)
);

CREATE TABLE dbo.t_condition_group_detail (
    brand_description text,
    brand_id varchar(100),
    condition_group_id varchar(100),
    condition_type_id varchar(100),
    family_description text,
    family_id varchar(100),
    flavor_description text,
    flovor_id varchar(100),
    item_description text,
    item_id varchar(100),
    item_level varchar(255),
    item_type varchar(100),
    line_number numeric,
    max_value numeric,
    min_value numeric,
    promo_id varchar(100),
    system_company_id varchar(100),
    value varchar(255)
);

CREATE TABLE dbo.t_condo_historical_measurement (
    condo_id varchar(100),
    consumption numeric,
    final_measurement numeric,
    initial_measurement numeric,
    lecture_date timestamp(3),
    lecture_id varchar(100),
    meter_id varchar(100),
    month numeric,
    year numeric
);

CREATE TABLE dbo.t_condo_meter (
    condo_id varchar(100),
    correction_measurement numeric,
    initial_measurement numeric,
    install_date timestamp(3),
    meter_id varchar(100),
    meter_type varchar(100),
    state_id varchar(100)
);

CREATE TABLE dbo.t_condo_text (
    condo_id varchar(100),
    line_id varchar(100),
    system_company_id varchar(100),
    text text
);

CREATE TABLE dbo.t_condominium (
    common_area_cubic_meters numeric,
    condo_id varchar(100),
    cost_center varchar(255),
    cubic_meters numeric,
    due_date timestamp(3),
    meter_variation_global_counter numeric,
    meter_variation_individual_counter numeric,
    name varchar(255),
    price_list numeric,
    system_company_id varchar(100),
    water_treatment_percentage numeric
);

CREATE TABLE dbo.t_config (
    system_company_id varchar(100),
    item_id varchar(255),
    value varchar(255),
    PRIMARY KEY (system_company_id, item_id)
);

CREATE TABLE dbo.t_config_print (
    fel_agenteiva1 varchar(255),
    fel_agenteiva2 varchar(255),
    fel_agenteretencion varchar(255),
    fel_bodega varchar(255),
    fel_codigoestablecimiento varchar(255),
    fel_codigomoneda varchar(255),
    fel_codigopais varchar(255),
    fel_codigopostal varchar(255),
    fel_correoemisor varchar(255),
    fel_departamento varchar(255),
    fel_direccion varchar(255),
    fel_empresa varchar(255),
    fel_idvendedor varchar(255),
    fel_municipio varchar(255),
    fel_nit varchar(255),
    fel_nombrebodega varchar(255),
    fel_nombresucursal varchar(255),
    fel_nombrevendedor varchar(255),
    fel_pagoisr1 varchar(255),
    fel_pagoisr2 varchar(255),
    fel_pais varchar(255),
    fel_regimen varchar(255),
    fel_sucursal varchar(255),
    fel_telefonos varchar(255),
    item_id varchar(100),
    route_id varchar(255),
    system_company_id varchar(100),
    value varchar(255)
);

CREATE TABLE dbo.t_config_x_route (
    system_company_id varchar(100),
    route_id varchar(100),
    item_id varchar(100),
    value varchar(255),
    PRIMARY KEY (system_company_id, route_id, item_id)
);

CREATE TABLE dbo.t_consignment_plan (
    consignment_code varchar(100),
    customer_id varchar(100),
    expiration_date timestamp(3)
);

CREATE TABLE dbo.t_consignment_plan_detail (
    consignment_code varchar(100),
    item_id varchar(100),
    units numeric
);

CREATE TABLE dbo.t_credit_card (
    credit_card varchar(255),
    description text
);

CREATE TABLE dbo.t_credit_line (
    credit_line varchar(255),
    description text
);

CREATE TABLE dbo.t_credit_line_x_customer (
    balance numeric,
    card_code varchar(100),
    credit_limit numeric,
    credit_line varchar(255)
);

CREATE TABLE dbo.t_credit_messages_x_customer (
    code varchar(100),
    customer_id varchar(100),
    description text,
    operation_type varchar(100),
    route_id varchar(100)
);

CREATE TABLE dbo.t_credit_note (
    system_company_id varchar(100),
    series varchar(100),
    doc_num numeric,
    canceled varchar(10),
    card_name varchar(255),
    doc_date timestamp(3),
    doc_total numeric,
    route_id varchar(100),
    PRIMARY KEY (series, doc_num)
);

CREATE TABLE dbo.t_credit_note_erp (
    address text,
    card_code varchar(100),
    card_name varchar(255),
    comments text,
    disc_sum numeric,
    doc_date timestamp(3),
    doc_due_date timestamp(3),
    doc_entry numeric,
    doc_num numeric,
    doc_status varchar(10),
    doc_total numeric,
    doc_total_fc numeric,
    nit varchar(255),
    paid_to_date timestamp(3),
    ref1 varchar(255),
    series varchar(100),
    slp_code varchar(100),
    vat_sum numeric
);

CREATE TABLE dbo.t_currency (
    currency_id varchar(100),
    decimals numeric,
    locked varchar(10),
    name varchar(255),
    printed_code varchar(100),
    rounding numeric,
    user_id varchar(100),
    user_id2 varchar(255),
    PRIMARY KEY (currency_id)
);

CREATE TABLE dbo.t_currency_x_t_system_company (
    currency_id varchar(100),
    default_ varchar(10),
    system_company_id varchar(100)
);

CREATE TABLE dbo.t_customer (
    system_company_id varchar(100),
    customer_id varchar(100),
    address text,
    address2 text,
    all_invoice_dpi varchar(255),
    anniversary timestamp(3),
    apply_advantages varchar(255),
    apply_discounts varchar(255),
    barcode varchar(255),
    birthday timestamp(3),
    business_type_id varchar(100),
    c_status varchar(10),
    c_type varchar(100),
    canton varchar(255),
    cellular varchar(255),
    channel_id varchar(100),
    colony varchar(255),
    company_name varchar(255),
    contact_person varchar(255),
    credit_line varchar(255),
    discount numeric,
    dpi varchar(255),
    e_mail varchar(255),
    fathercard varchar(255),
    fax varchar(255),
    group_id varchar(100),
    last_atention timestamp(3),
    latitude numeric,
    level_id varchar(100),
    longitude numeric,
    mail_address text,
    name varchar(255),
    nit varchar(255),
    ordersbal varchar(255),
    phones varchar(255),
    price_list varchar(100),
    selected varchar(255),
    show_sale_history varchar(255),
    small_village varchar(255),
    trade_name varchar(255),
    village varchar(255),
    warehouse_id varchar(255),
    zone varchar(255),
    PRIMARY KEY (system_company_id, customer_id)
);

CREATE TABLE dbo.t_customer_balance (
    balance numeric,
    balance_diff numeric,
    credit_line varchar(255),
    customer_id varchar(100),
    default_days numeric,
    description text,
    document varchar(255),
    exp_date timestamp(3),
    inv_date timestamp(3),
    percentage numeric,
    sequence numeric
);

CREATE TABLE dbo.t_customer_discount (
    card_code varchar(100),
    cardcode varchar(255),
    discount numeric,
    item_code varchar(100),
    itemcode varchar(255),
    price numeric,
    slp_code varchar(100)
);

CREATE TABLE dbo.t_customers_x_t_route (
    system_company_id varchar(255),
    route_id varchar(100),
    customer_id varchar(100),
    day_ varchar(255),
    deactivate varchar(10),
    deactivate_comment varchar(255),
    priority numeric,
    sync varchar(10),
    week_ varchar(255),
    PRIMARY KEY (system_company_id, route_id, customer_id)
);

CREATE TABLE dbo.t_dates_discount (
    card_code varchar(100),
    disc_type numeric,
    discount numeric,
    from_date timestamp(3),
    item_code varchar(100),
    line_num numeric,
    price numeric,
    slp_code varchar(100),
    to_date timestamp(3)
);

CREATE TABLE dbo.t_department (
    code varchar(100),
    name varchar(255),
    object varchar(255)
);

CREATE TABLE dbo.t_dispatch_information (
    description text,
    operation_id varchar(100),
    value varchar(255)
);

CREATE TABLE dbo.t_dispatch_min_payment (
    customer_id varchar(100),
    description text,
    name varchar(255),
    operation_id varchar(100),
    operation_type varchar(100),
    parent_id varchar(100),
    route_id varchar(100),
    sub_total numeric,
    total numeric,
    total_adj numeric,
    total_tax numeric,
    type varchar(100)
);

CREATE TABLE dbo.t_dispatch_min_payment_detail (
    base_price numeric,
    bonus varchar(255),
    credit_line varchar(255),
    customer_id varchar(100),
    discount numeric,
    item_id varchar(100),
    operation_id varchar(100),
    price numeric,
    promo_code varchar(100),
    quantity numeric,
    return_reason_code varchar(100),
    route_id varchar(100),
    type varchar(100)
);

CREATE TABLE dbo.t_dispatch_operation_detail (
    base_price numeric,
    bonus varchar(255),
    customer_id varchar(100),
    discount numeric,
    item_id varchar(100),
    operation_id varchar(100),
    price numeric,
    promo_code varchar(100),
    quantity numeric,
    return_reason_code varchar(100),
    route_id varchar(100),
    type varchar(100)
);

CREATE TABLE dbo.t_dispatch_operation_x_customer (
    customer_id varchar(100),
    description text,
    name varchar(255),
    operation_id varchar(100),
    operation_type varchar(100),
    parent_id varchar(100),
    route_id varchar(100),
    sub_total numeric,
    total numeric,
    total_adj numeric,
    total_tax numeric,
    type varchar(100)
);

CREATE TABLE dbo.t_dispatch_x_route (
    system_company_id varchar(100),
    route_id varchar(100),
    series varchar(100),
    doc_num numeric,
    date timestamp(3),
    PRIMARY KEY (system_company_id, route_id, series, doc_num)
);

CREATE TABLE dbo.t_employee (
    dept varchar(255),
    email varchar(255),
    emp_id varchar(100),
    first_name varchar(255),
    last_name varchar(255),
    middle_name varchar(255),
    sex varchar(255),
    user_id varchar(100)
);

CREATE TABLE dbo.t_end_day_checklist (
    description text,
    id_item varchar(255),
    status varchar(10),
    system_company_id varchar(100)
);

CREATE TABLE dbo.t_endday_x_route (
    route_id varchar(100),
    date_ended timestamp(3),
    regdate timestamp(3),
    total_invoices numeric,
    total_invreceipts numeric,
    total_salesord numeric,
    PRIMARY KEY (route_id, date_ended)
);

CREATE TABLE dbo.t_epin_info_x_customer (
    customer_id varchar(100),
    epin_id varchar(100),
    epin_telephone varchar(255),
    new varchar(10),
    sync varchar(10),
    system_company_id varchar(100)
);

CREATE TABLE dbo.t_esfa_licenses (
    system_company_id varchar(100),
    route_id varchar(100),
    license_key varchar(255),
    expiration_date timestamp(3),
    PRIMARY KEY (system_company_id, route_id, license_key)
);

CREATE TABLE dbo.t_fc_rate (
    currency_id varchar(100),
    rate numeric,
    rate_date timestamp(3),
    system_company_id varchar(255),
    user_id varchar(100)
);

CREATE TABLE dbo.t_file (
    description text,
    id varchar(100)
);

CREATE TABLE dbo.t_group (
    description text,
    group_id varchar(100),
    group_type_id numeric,
    level_id varchar(100),
    level_id_2 varchar(255),
    parent_group varchar(255)
);

CREATE TABLE dbo.t_group2 (
    description text,
    group_id varchar(100),
    group_type_id varchar(100),
    level_id varchar(100),
    level_id_2 varchar(255),
    parent_group varchar(255)
);

CREATE TABLE dbo.t_grouping (
    group_id varchar(100),
    item_id varchar(100)
);

CREATE TABLE dbo.t_historical_measurement (
    consumption numeric,
    doc_num numeric,
    final_measurement numeric,
    initial_measurement numeric,
    invoiced varchar(10),
    measurement_type numeric,
    meter_id varchar(100),
    month numeric,
    property_id varchar(100),
    year numeric
);

CREATE TABLE dbo.t_image_x_customer (
    customer_id varchar(100),
    file_path varchar(500)
);

CREATE TABLE dbo.t_image_x_item (
    create_date timestamp(3) DEFAULT dbo.getdate(),
    company varchar(100),
    doc_entry numeric,
    imagen varchar(255),
    item_id varchar(100),
    route_id varchar(100)
);

CREATE TABLE dbo.t_inventory_list (
    doc_entry numeric,
    date_ timestamp(3),
    route_id varchar(100),
    type_document numeric,
    PRIMARY KEY (doc_entry)
);

CREATE TABLE dbo.t_inventory_list_detail (
    doc_entry numeric,
    item_id varchar(100),
    qty_product numeric
);

CREATE TABLE dbo.t_inventory_list_status (
    document varchar(255),
    route_id varchar(100),
    status varchar(255),
    target_doc_num numeric,
    target_series varchar(100),
    update_date timestamp(3),
    warehouse_id varchar(100),
    PRIMARY KEY (document)
);

CREATE TABLE dbo.t_invoice (
    system_company_id varchar(255),
    doc_entry numeric,
    address text,
    address2 text,
    cancel_date timestamp(3),
    canceled varchar(255),
    card_code varchar(100),
    card_name varchar(255),
    closing_date timestamp(3),
    comments text,
    confirmed varchar(10),
    create_date timestamp(3),
    disc_percent numeric,
    disc_sum numeric,
    disc_sum_fc numeric,
    doc_curr varchar(255),
    doc_date timestamp(3),
    doc_due_date timestamp(3),
    doc_entry_hh numeric,
    doc_num numeric,
    doc_rate numeric,
    doc_status varchar(255),
    doc_time numeric,
    doc_total numeric,
    doc_total_fc numeric,
    doc_type varchar(100),
    error_code varchar(100),
    error_description text,
    esfa_status varchar(10),
    hand_written varchar(10),
    object_type varchar(100),
    paid_fc numeric,
    paid_sum numeric,
    paid_sum_fc numeric,
    paid_to_date timestamp(3),
    payment_method_id varchar(100),
    printed varchar(10),
    ref1 varchar(255),
    ref2 varchar(255),
    route_id varchar(100),
    serie_type varchar(100),
    series varchar(255),
    slp_code varchar(100),
    sync varchar(255),
    tax_date timestamp(3),
    update_date timestamp(3),
    vat_date timestamp(3),
    vat_sum numeric,
    vat_sum_fc numeric,
    vm_reference varchar(255),
    PRIMARY KEY (system_company_id, doc_entry)
);

CREATE TABLE dbo.t_invoice_erp (
    address text,
    address2 text,
    cancel_date timestamp(3),
    canceled varchar(255),
    card_code varchar(100),
    card_name varchar(255),
    comments text,
    confirmed varchar(10),
    create_date timestamp(3),
    disc_percent numeric,
    disc_sum numeric,
    disc_sum_fc numeric,
    doc_curr varchar(255),
    doc_date timestamp(3),
    doc_due_date timestamp(3),
    doc_entry numeric,
    doc_num numeric,
    doc_rate numeric,
    doc_status varchar(255),
    doc_time numeric,
    doc_total numeric,
    doc_total_fc numeric,
    doc_type varchar(100),
    object_type varchar(100),
    paid_fc numeric,
    paid_sum numeric,
    paid_sum_fc numeric,
    paid_to_date timestamp(3),
    printed varchar(10),
    ref1 varchar(255),
    route_id varchar(100),
    series numeric,
    slp_code varchar(100),
    system_company_id varchar(100),
    tax_date timestamp(3),
    update_date timestamp(3),
    vat_date timestamp(3),
    vat_sum numeric,
    vat_sum_fc numeric
);

CREATE TABLE dbo.t_invoice_erp_row (
    acct_code varchar(100),
    base_entry numeric,
    base_line numeric,
    base_qty numeric,
    base_ref varchar(255),
    base_type varchar(100),
    commission numeric,
    currency varchar(255),
    description text,
    disc_prcnt numeric,
    doc_entry numeric,
    item_code varchar(100),
    line_num numeric,
    line_status varchar(10),
    line_total numeric,
    open_qty numeric,
    open_sum numeric,
    open_sum_fc numeric,
    price numeric,
    quantity numeric,
    rate numeric,
    ship_date timestamp(3),
    slp_code varchar(100),
    system_company_id varchar(100),
    target_entry numeric,
    target_type varchar(100),
    tax_code varchar(100),
    tax_status varchar(10),
    tax_type varchar(100),
    total_frgn numeric,
    vat_prcnt numeric,
    vat_sum numeric,
    vat_sum_frgn numeric,
    whs_code varchar(100)
);

CREATE TABLE dbo.t_invoice_row (
    system_company_id varchar(100),
    doc_entry numeric,
    line_num numeric,
    acct_code varchar(100),
    base_entry numeric,
    base_line numeric,
    base_open_qty numeric,
    base_qty numeric,
    base_ref varchar(255),
    base_type varchar(100),
    brand_dsc text,
    brand_id varchar(100),
    commission numeric,
    currency varchar(255),
    description text,
    disc_prcnt numeric,
    family_dsc text,
    family_id varchar(100),
    flavor_dsc text,
    flavor_id varchar(100),
    item_code varchar(100),
    line_status varchar(10),
    line_total numeric,
    open_qty numeric,
    open_sum numeric,
    open_sum_fc numeric,
    price numeric,
    promotional varchar(255),
    quantity numeric,
    rate numeric,
    selling_qty numeric,
    selling_um varchar(255),
    ship_date timestamp(3),
    slp_code varchar(100),
    stock_um varchar(255),
    target_entry numeric,
    target_type varchar(100),
    tax_code varchar(100),
    tax_status varchar(10),
    tax_type varchar(100),
    total_frgn numeric,
    vat_prcnt numeric,
    vat_sum numeric,
    vat_sum_frgn numeric,
    whs_code varchar(100),
    PRIMARY KEY (system_company_id, doc_entry, line_num)
);

CREATE TABLE dbo.t_invoice_x_cond_group (
    id varchar(100),
    amount numeric,
    brand_id varchar(100),
    cond_amount numeric,
    cond_qty numeric,
    condition_group_id varchar(100),
    doc_entry numeric,
    family_id varchar(100),
    flavor_id varchar(100),
    item_code varchar(100),
    line_num numeric,
    prcnt_appl numeric,
    promo_id varchar(100),
    qty numeric,
    system_company_id varchar(100),
    PRIMARY KEY (id)
);

CREATE TABLE dbo.t_item (
    brand_id varchar(100),
    item_id varchar(100)
);

CREATE TABLE dbo.t_item_group (
    id varchar(100)
);

CREATE TABLE dbo.t_item_group_detail (
    group_id varchar(100),
    item_id varchar(100)
);

CREATE TABLE dbo.t_item_priority (
    item_id varchar(100),
    priority numeric
);

CREATE TABLE dbo.t_item_rule (
    name varchar(255),
    percentage numeric,
    system_company_id varchar(100),
    type_id varchar(100),
    water_pipe varchar(255)
);

CREATE TABLE dbo.t_item_x_route_group (
    item_id varchar(100),
    route_id varchar(100)
);

CREATE TABLE dbo.t_item_x_warehouse (
    item_id varchar(255),
    on_hand numeric,
    warehouse_id varchar(100)
);

CREATE TABLE dbo.t_kpi_log (
    curr_date timestamp(3),
    customer_id varchar(100)
);

CREATE TABLE dbo.t_kpi_sales (
    card_code varchar(100),
    doc_date timestamp(3)
);

CREATE TABLE dbo.t_max_cash_x_day (
    calendar_id varchar(100),
    comment text,
    day varchar(255),
    max_cash numeric,
    system_company_id varchar(100)
);

CREATE TABLE dbo.t_message (
    customer_id varchar(100),
    doc_tye varchar(255),
    end_date timestamp(3),
    message_id text,
    message_type text,
    msg_status text,
    route_id varchar(100),
    start_date timestamp(3),
    system_company_id varchar(100),
    text text
);

CREATE TABLE dbo.t_message_x_customer (
    customer_id varchar(100),
    message_id text,
    route_id varchar(100),
    text text
);

CREATE TABLE dbo.t_meter_state (
    description text,
    state_id varchar(100),
    system_company_id varchar(100)
);

CREATE TABLE dbo.t_min_stock (
    item_id varchar(100),
    max_quantity numeric,
    min_quantity numeric,
    route_id varchar(100),
    system_company_id varchar(255)
);

CREATE TABLE dbo.t_mobile_db_init (
    req_id numeric,
    create_date timestamp(3),
    log_date timestamp(3),
    route_id varchar(100),
    status varchar(255),
    PRIMARY KEY (req_id)
);

CREATE TABLE dbo.t_mobile_db_load (
    req_id numeric,
    create_date timestamp(3),
    log_date timestamp(3),
    route_id varchar(100),
    status varchar(255),
    PRIMARY KEY (req_id)
);

CREATE TABLE dbo.t_movbodd (
    generado varchar(10),
    linea varchar(255),
    location_d varchar(255),
    no_doc numeric,
    part_id varchar(100),
    req_qty numeric,
    sede varchar(255),
    selling_um varchar(255),
    status varchar(10),
    system_company_id varchar(255),
    tipo_doc varchar(255),
    us_qty numeric,
    warehouse_d varchar(255)
);

CREATE TABLE dbo.t_movbode (
    account_id varchar(100),
    autorizado varchar(10),
    customer_id varchar(100),
    descripcion text,
    fecha timestamp(3),
    generado varchar(255),
    invoice_id varchar(100),
    no_doc numeric,
    req_date timestamp(3),
    req_status varchar(10),
    route_id varchar(100),
    sede varchar(255),
    status varchar(255),
    system_company_id varchar(255),
    tipo_doc varchar(255),
    user_id varchar(100),
    user_name varchar(255)
);

CREATE TABLE dbo.t_non_sale_reason (
    system_company_id varchar(255),
    reason_id varchar(100),
    description text,
    kind_id varchar(100),
    locked varchar(10),
    PRIMARY KEY (system_company_id, reason_id)
);

CREATE TABLE dbo.t_old_promo_route (
    route_id varchar(100)
);

CREATE TABLE dbo.t_operation (
    description text,
    message text,
    operation_id varchar(100),
    operation_type varchar(100),
    show_message text,
    ticket_id varchar(100)
);

CREATE TABLE dbo.t_operation_exchange_reason (
    description text,
    operation_id varchar(100),
    reason_id varchar(100)
);

CREATE TABLE dbo.t_operation_x_customer (
    account_code varchar(100),
    card_code varchar(100),
    location varchar(255),
    operation_type varchar(100),
    order_type varchar(100)
);

CREATE TABLE dbo.t_operations_detail (
    box_id varchar(100),
    brand_dsc text,
    brand_id varchar(100),
    container_id varchar(100),
    converted_unit varchar(255),
    credit_line varchar(255),
    description text,
    family_dsc text,
    family_id varchar(100),
    flavor_dsc text,
    flavor_id varchar(100),
    is_returnable varchar(10),
    item_id varchar(100),
    large_description text,
    operation_id varchar(100),
    presentation varchar(255),
    serial varchar(255),
    stock_um varchar(255)
);

CREATE TABLE dbo.t_password_change_req (
    req_id numeric,
    log_date timestamp(3),
    prov_pass varchar(255),
    route_id varchar(100),
    status varchar(255),
    PRIMARY KEY (req_id)
);

CREATE TABLE dbo.t_password_log (
    date_time timestamp(3),
    doc_entry numeric,
    login_user_id varchar(100),
    new_password varchar(255),
    old_password varchar(255),
    owner_user_id varchar(100),
    system_company_id varchar(100)
);

CREATE TABLE dbo.t_payment_erp (
    card_code varchar(100),
    card_name varchar(255),
    cash_sum numeric,
    check_sum numeric,
    comments text,
    doc_curr varchar(255),
    doc_date timestamp(3),
    doc_entry numeric,
    doc_num numeric,
    doc_rate numeric,
    doc_status varchar(255),
    doc_total numeric,
    doc_total_fc numeric,
    paid_to_date timestamp(3),
    series varchar(100),
    slp_code varchar(100)
);

CREATE TABLE dbo.t_payment_method (
    system_company_id varchar(255),
    payment_method_id varchar(100),
    default_bank varchar(255),
    description text,
    glaccount varchar(255),
    maximum_amount numeric,
    minumum_amount numeric,
    PRIMARY KEY (system_company_id, payment_method_id)
);

CREATE TABLE dbo.t_policy (
    name varchar(255),
    policy_id varchar(100)
);

CREATE TABLE dbo.t_print (
    system_company_id varchar(100),
    print_id varchar(100),
    baund varchar(255),
    buffer_size numeric,
    carry_return varchar(255),
    comm varchar(255),
    databits varchar(255),
    default_ varchar(10),
    hshake varchar(255),
    parity varchar(255),
    sleep_time numeric,
    stopdb varchar(255),
    PRIMARY KEY (system_company_id, print_id)
);

CREATE TABLE dbo.t_print_format (
    content text,
    format_id varchar(100),
    system_company_id varchar(100)
);

CREATE TABLE dbo.t_print_x_route (
    system_company_id varchar(255),
    route_id varchar(100),
    print_id varchar(255),
    PRIMARY KEY (system_company_id, route_id, print_id)
);

CREATE TABLE dbo.t_priority_x_t_channel (
    channel_id varchar(100),
    priority_id varchar(100),
    system_company_id varchar(100)
);

CREATE TABLE dbo.t_priority_x_t_customers (
    customer_id varchar(100),
    priority_id varchar(100),
    system_company_id varchar(100)
);

CREATE TABLE dbo.t_priority_x_t_group (
    group_id varchar(100),
    level_id varchar(100),
    priority_id varchar(100),
    system_company_id varchar(100)
);

CREATE TABLE dbo.t_priority_x_t_route (
    priority_id varchar(100),
    route_id varchar(100),
    system_company_id varchar(255)
);

CREATE TABLE dbo.t_priority_x_t_sec_privilege (
    priority numeric,
    priority_id varchar(100),
    privilege_id varchar(100),
    system_company_id varchar(255)
);

CREATE TABLE dbo.t_priv_x_role (
    privilege_id varchar(100),
    role_id varchar(100),
    role_type varchar(255),
    system_company_id varchar(100)
);

CREATE TABLE dbo.t_privilege (
    class varchar(10),
    control_id varchar(100),
    description text,
    item_seq numeric,
    name varchar(255),
    navegate varchar(255),
    parent_id varchar(100),
    privilege_id varchar(100),
    type varchar(100)
);

CREATE TABLE dbo.t_promo (
    system_company_id varchar(255),
    promo_id varchar(100),
    description text,
    end_date timestamp(3),
    exclusive varchar(10),
    message text,
    name varchar(255),
    radom varchar(255),
    show_reminder varchar(255),
    start_date timestamp(3),
    type_2 varchar(255),
    PRIMARY KEY (system_company_id, promo_id)
);

CREATE TABLE dbo.t_promo_combo (
    amount numeric,
    combo_id varchar(100),
    inclusive varchar(10),
    quantity numeric,
    system_company_id varchar(100),
    type varchar(100)
);

CREATE TABLE dbo.t_promo_combo_detail (
    amount numeric,
    combo_id varchar(100),
    item_id varchar(100),
    quantity numeric,
    type varchar(100)
);

CREATE TABLE dbo.t_promo_max_qty (
    curr_qty numeric,
    customer_id varchar(100),
    max_qty numeric,
    promo_id varchar(100),
    system_company_id varchar(100)
);

CREATE TABLE dbo.t_promo_x_t_channel (
    channel_id varchar(100),
    promo_id varchar(100),
    system_company_id varchar(100)
);

CREATE TABLE dbo.t_promo_x_t_customer (
    customer_id varchar(100),
    promo_id varchar(100),
    system_company_id varchar(100),
    system_company_id2 varchar(255)
);

CREATE TABLE dbo.t_promo_x_t_group (
    group_id varchar(100),
    level_id varchar(100),
    promo_id varchar(100),
    system_company_id varchar(255)
);

CREATE TABLE dbo.t_promo_x_t_route (
    promo_id varchar(100),
    route_id varchar(100),
    system_company_id varchar(255)
);

CREATE TABLE dbo.t_promos_link (
    promo_id1 varchar(255),
    promo_id2 varchar(255),
    system_company_id varchar(100)
);

CREATE TABLE dbo.t_property (
    condo_id varchar(100),
    identifier varchar(255),
    property_id varchar(100),
    subtype varchar(255),
    type varchar(100)
);

CREATE TABLE dbo.t_property_item (
    allocation_id varchar(100),
    item_code varchar(100),
    item_type varchar(100),
    special_price numeric,
    state varchar(255),
    valid_from timestamp(3),
    valid_to timestamp(3)
);

CREATE TABLE dbo.t_property_meter (
    correction_measurement numeric,
    initial_measurement numeric,
    install_date timestamp(3),
    meter_id varchar(100),
    property_id varchar(100),
    state_id varchar(100)
);

CREATE TABLE dbo.t_property_type (
    cost_center varchar(255),
    name varchar(255),
    property_type_id varchar(100)
);

CREATE TABLE dbo.t_property_x_customer (
    allocation_id varchar(100),
    bill numeric,
    billing_address text,
    billing_name varchar(255),
    billing_number numeric,
    card_name varchar(255),
    common_area_cubic_meters numeric,
    condominium varchar(255),
    consumption_avg numeric,
    counter_code varchar(100),
    counter_installation_date timestamp(3),
    customer_id varchar(100),
    debt numeric,
    initial_lecture numeric,
    previous_balance numeric,
    property_id varchar(100),
    property_type varchar(100),
    u_activo varchar(255),
    u_fechafin varchar(255),
    u_fechaini varchar(255)
);

CREATE TABLE dbo.t_property_x_t_route (
    condo_id varchar(100),
    date_created timestamp(3),
    day_ varchar(255),
    deactivate varchar(10),
    deactivate_comment varchar(255),
    priority numeric,
    property_id varchar(100),
    route_id varchar(100),
    sync varchar(10),
    system_company_id varchar(100),
    week_ varchar(255)
);

CREATE TABLE dbo.t_query_movil (
    id varchar(100)
);

CREATE TABLE dbo.t_question (
    system_company_id varchar(100),
    question_id varchar(100),
    description text,
    question_type_id varchar(100),
    PRIMARY KEY (system_company_id, question_id)
);

CREATE TABLE dbo.t_question_set (
    answer_id varchar(100),
    question_id varchar(100),
    related_to varchar(255),
    system_company_id varchar(100)
);

CREATE TABLE dbo.t_question_type (
    description text,
    question_type_id varchar(100)
);

CREATE TABLE dbo.t_question_x_answer_exception (
    answer_id varchar(100),
    question_id varchar(100),
    survey_id varchar(100),
    system_company_id varchar(100)
);

CREATE TABLE dbo.t_question_x_survey (
    priority numeric,
    question_id varchar(100),
    survey_id varchar(100),
    system_company_id varchar(100)
);

CREATE TABLE dbo.t_range_discount (
    discount numeric,
    discount2 varchar(255),
    item_id varchar(100),
    range_max numeric,
    range_min numeric,
    slp_code varchar(100)
);

CREATE TABLE dbo.t_reason_credit_note (
    id varchar(100)
);

CREATE TABLE dbo.t_receipt (
    description text,
    max_copies numeric,
    ticket_id varchar(100)
);

CREATE TABLE dbo.t_return (
    system_company_id varchar(100),
    doc_entry numeric,
    address text,
    card_code varchar(100),
    card_name varchar(255),
    comments text,
    doc_date timestamp(3),
    doc_due_date timestamp(3),
    doc_num numeric,
    doc_status varchar(255),
    doc_total numeric,
    serie_type varchar(100),
    series varchar(100),
    PRIMARY KEY (system_company_id, doc_entry)
);

CREATE TABLE dbo.t_route (
    system_company_id varchar(255),
    route_id varchar(255),
    average_kilometrage numeric,
    calendar_id varchar(255),
    channel_id varchar(255),
    complete_day timestamp(3),
    condominium_id varchar(100),
    curr_week numeric,
    db_weeks numeric,
    description text,
    discount_code varchar(100),
    epin_id varchar(100),
    epin_telephone varchar(255),
    group_id varchar(255),
    hh_id varchar(255),
    ip_factory_talk varchar(255),
    item_group_id varchar(100),
    kind_id varchar(255),
    last_inventory_task timestamp(3),
    level_id varchar(100),
    location varchar(255),
    max_cash numeric,
    max_cash_mmt numeric,
    max_new_customers numeric,
    mmt_code varchar(100),
    mmt_telephone varchar(255),
    month numeric,
    name varchar(255),
    puerto varchar(100),
    records_hisotry numeric,
    sale_employee_id varchar(100),
    supervisor varchar(255),
    vehicle_id varchar(100),
    version varchar(255),
    warehouse_id varchar(100),
    weeks numeric,
    year numeric,
    PRIMARY KEY (system_company_id, route_id)
);

CREATE TABLE dbo.t_route_group_row (
    group_id varchar(100),
    route_id varchar(100)
);

CREATE TABLE dbo.t_routestogenerate (
    routecode varchar(255)
);

CREATE TABLE dbo.t_sale_goal_x_customer (
    customer_id varchar(100),
    day_qty numeric,
    end_date timestamp(3),
    sale_goal_id varchar(100),
    show_by_family varchar(255),
    show_by_subfamily varchar(255),
    show_global varchar(255),
    start_date timestamp(3),
    system_company_id varchar(255)
);

CREATE TABLE dbo.t_sale_goal_x_customer_detail (
    amount numeric,
    brand_description text,
    brand_id varchar(100),
    curr_amount numeric,
    curr_qty numeric,
    customer_id varchar(100),
    family_descripton varchar(255),
    family_id varchar(100),
    flavor_description text,
    flavor_id varchar(100),
    item_description text,
    item_id varchar(100),
    qty numeric,
    sale_goal_id varchar(100),
    system_company_id varchar(100)
);

CREATE TABLE dbo.t_sale_goal_x_family (
    amount numeric,
    curr_amount numeric,
    curr_qty numeric,
    family_description text,
    family_id varchar(100),
    qty numeric,
    route_id varchar(100),
    sale_goal_id varchar(100),
    system_company_id varchar(100)
);

CREATE TABLE dbo.t_sale_goal_x_route (
    day_qty numeric,
    end_date timestamp(3),
    payment_amount numeric,
    perspective varchar(255),
    route_id varchar(100),
    sale_goal_id varchar(100),
    show_by_family varchar(255),
    show_by_subfamily varchar(255),
    show_global varchar(255),
    show_payment varchar(255),
    start_date timestamp(3),
    system_company_id varchar(255)
);

CREATE TABLE dbo.t_sale_goal_x_route_detail (
    amount numeric,
    brand_description text,
    brand_id varchar(100),
    family_description text,
    family_id varchar(100),
    flavor_description text,
    flavor_id varchar(100),
    item_description text,
    item_id varchar(100),
    qty numeric,
    route_id varchar(100),
    sale_goal_id varchar(100),
    system_company_id varchar(100)
);

CREATE TABLE dbo.t_sale_history (
    card_code varchar(100),
    comments text,
    doc_date timestamp(3),
    doc_entry numeric,
    doc_status varchar(10),
    doc_total numeric,
    doc_type varchar(100),
    system_company_id varchar(100)
);

CREATE TABLE dbo.t_sale_history_products (
    card_code varchar(100),
    doc_entry numeric,
    item_code varchar(100),
    line_total numeric,
    quantity numeric
);

CREATE TABLE dbo.t_sale_ord_x_cond_group (
    system_company_id varchar(100),
    id varchar(100),
    amount numeric,
    brand_id varchar(100),
    cond_amount numeric,
    cond_qty numeric,
    condition_group_id varchar(100),
    doc_entry numeric,
    family_id varchar(100),
    flavor_id varchar(100),
    item_code varchar(100),
    line_num numeric,
    prcnt_appl numeric,
    promo_id varchar(100),
    qty numeric,
    PRIMARY KEY (system_company_id, id)
);

CREATE TABLE dbo.t_sale_order (
    system_company_id varchar(100),
    doc_entry numeric,
    address text,
    address2 text,
    cancel_date timestamp(3),
    canceled varchar(255),
    card_code varchar(100),
    card_name varchar(255),
    closing_date timestamp(3),
    comments text,
    confirmed varchar(10),
    create_date timestamp(3),
    disc_percent numeric,
    disc_sum numeric,
    disc_sum_fc numeric,
    doc_curr varchar(255),
    doc_date timestamp(3),
    doc_due_date timestamp(3),
    doc_entry_hh numeric,
    doc_num numeric,
    doc_rate numeric,
    doc_status varchar(255),
    doc_time numeric,
    doc_total numeric,
    doc_total_fc numeric,
    doc_type varchar(100),
    error_code varchar(100),
    error_description text,
    esfa_status varchar(255),
    hand_written varchar(10),
    object_type varchar(100),
    paid_fc numeric,
    paid_sum numeric,
    paid_sum_fc numeric,
    paid_to_date timestamp(3),
    payment_method_id varchar(100),
    printed varchar(10),
    ref1 varchar(255),
    ref2 varchar(255),
    route_id varchar(100),
    serie_type varchar(100),
    series varchar(100),
    slp_code varchar(100),
    sync varchar(255),
    tax_date timestamp(3),
    update_date timestamp(3),
    vat_date timestamp(3),
    vat_sum numeric,
    vat_sum_fc numeric,
    vm_reference varchar(255),
    PRIMARY KEY (system_company_id, doc_entry)
);

CREATE TABLE dbo.t_sale_order_erp (
    address text,
    address2 text,
    cancel_date timestamp(3),
    canceled varchar(255),
    card_code varchar(100),
    card_name varchar(255),
    comments text,
    confirmed varchar(10),
    create_date timestamp(3),
    disc_percent numeric,
    disc_sum numeric,
    disc_sum_fc numeric,
    doc_curr varchar(255),
    doc_date timestamp(3),
    doc_due_date timestamp(3),
    doc_entry numeric,
    doc_entry_bo numeric,
    doc_num numeric,
    doc_rate numeric,
    doc_status varchar(10),
    doc_time numeric,
    doc_total numeric,
    doc_total_fc numeric,
    doc_type varchar(100),
    id_viaje varchar(255),
    object_type varchar(100),
    paid_fc numeric,
    paid_sum numeric,
    paid_sum_fc numeric,
    paid_to_date timestamp(3),
    printed varchar(10),
    reason_id varchar(100),
    ref1 varchar(255),
    ref2 varchar(255),
    route_id varchar(100),
    series varchar(100),
    slp_code varchar(100),
    system_company_id varchar(100),
    tax_date timestamp(3),
    update_date timestamp(3),
    vat_date timestamp(3),
    vat_sum numeric,
    vat_sum_fc numeric
);

CREATE TABLE dbo.t_sale_order_erp_row (
    acct_code varchar(100),
    base_entry numeric,
    base_line numeric,
    base_qty numeric,
    base_ref varchar(255),
    base_type varchar(100),
    commission numeric,
    currency varchar(255),
    description text,
    disc_prcnt numeric,
    doc_entry numeric,
    item_code varchar(100),
    line_num numeric,
    line_status varchar(10),
    line_total numeric,
    open_qty numeric,
    open_sum numeric,
    open_sum_fc numeric,
    price numeric,
    quantity numeric,
    rate numeric,
    ship_date timestamp(3),
    slp_code varchar(100),
    system_company_id varchar(100),
    target_entry numeric,
    target_type varchar(100),
    tax_code varchar(100),
    tax_status varchar(10),
    tax_type varchar(100),
    total_frgn numeric,
    vat_sum numeric,
    vat_sum_frgn numeric,
    whs_code varchar(100)
);

CREATE TABLE dbo.t_sale_order_history (
    address text,
    card_code varchar(100),
    card_name varchar(255),
    comments text,
    doc_date timestamp(3),
    doc_due_date timestamp(3),
    doc_entry numeric,
    doc_num numeric,
    doc_total numeric,
    serie_type varchar(100),
    series varchar(100),
    system_company_id varchar(100)
);

CREATE TABLE dbo.t_sale_order_history_row (
    card_code varchar(100),
    description text,
    doc_entry numeric,
    item_code varchar(100),
    line_total numeric,
    price numeric,
    quantity numeric,
    system_company_id varchar(100)
);

CREATE TABLE dbo.t_sale_order_row (
    system_company_id varchar(100),
    doc_entry numeric,
    item_code varchar(100),
    description text,
    line_total numeric,
    price numeric,
    promotional varchar(255),
    quantity numeric,
    PRIMARY KEY (system_company_id, doc_entry, item_code)
);

CREATE TABLE dbo.t_sale_order_row_erp (
    base_line numeric,
    description text,
    doc_entry numeric,
    item_code varchar(100),
    line_total numeric,
    price numeric,
    quantity numeric,
    route_id varchar(100),
    slp_code varchar(100),
    system_company_id varchar(100)
);

CREATE TABLE dbo.t_sequence (
    name varchar(255),
    value bigint,
    PRIMARY KEY (name)
);
-- The sequence the code takes numbers from (DBManager.GetSequenceValue): stock requests.
INSERT INTO dbo.t_sequence (name, value) VALUES ('s_stock_req', 0);

-- Columns in the order cls_invoicing (004) writes them by position (add_new, update_data).
CREATE TABLE dbo.t_serie (
    serie_id varchar(255),
    serie_type varchar(255),
    system_company_id varchar(255),
    name varchar(255),
    initial_number numeric,
    next_number numeric,
    last_number numeric,
    prefix_string varchar(255),
    suffix_string varchar(255),
    remark text,
    locked varchar(10),
    year_end_closing varchar(255),
    company_name1 varchar(255),
    company_name2 varchar(255),
    address text,
    phones varchar(255),
    nit varchar(255),
    resolution_number numeric,
    resolution_date timestamp(3),
    patente varchar(255),
    create_date timestamp(3),
    serie varchar(255),
    serie_sap_id varchar(100),
    warehouse_sap_id varchar(100),
    glaccount_payment varchar(255),
    cost_center varchar(255),
    due_date timestamp(3),
    PRIMARY KEY (system_company_id, serie_id, serie_type)
);

CREATE TABLE dbo.t_serie_x_t_route (
    system_company_id varchar(255),
    route_id varchar(100),
    serie_id varchar(255),
    serie_type varchar(255),
    PRIMARY KEY (system_company_id, route_id, serie_id, serie_type)
);

CREATE TABLE dbo.t_series_x_item (
    item_id varchar(100),
    serie_num numeric,
    status varchar(255),
    system_company_id varchar(100),
    warehouse_id varchar(100)
);

CREATE TABLE dbo.t_series_x_route (
    item_id varchar(100),
    route_id varchar(100),
    serie_num numeric,
    system_company_id varchar(100)
);

CREATE TABLE dbo.t_start_point (
    altitude numeric,
    bar_code varchar(100),
    descripton varchar(255),
    longitude numeric,
    system_company_id varchar(100)
);

CREATE TABLE dbo.t_survey (
    system_company_id varchar(100),
    survey_id varchar(100),
    description text,
    end_date timestamp(3),
    name varchar(255),
    obligatory varchar(10),
    questions varchar(255),
    start_date timestamp(3),
    title varchar(255),
    PRIMARY KEY (system_company_id, survey_id)
);

CREATE TABLE dbo.t_survey_x_customer (
    customer_id varchar(100),
    end_date timestamp(3),
    obligatory varchar(10),
    start_date timestamp(3),
    survey_id varchar(100),
    system_company_id varchar(100)
);

CREATE TABLE dbo.t_survey_x_property (
    end_date timestamp(3),
    obligatory varchar(10),
    property_id varchar(100),
    start_date timestamp(3),
    survey_id varchar(100),
    system_company_id varchar(100)
);

CREATE TABLE dbo.t_survey_x_t_channel (
    channel_id varchar(100),
    survey_id varchar(100),
    system_company_id varchar(100)
);

CREATE TABLE dbo.t_survey_x_t_group (
    group_id varchar(100),
    level_id varchar(100),
    survey_id varchar(100),
    system_company_id varchar(100)
);

CREATE TABLE dbo.t_survey_x_t_route (
    route_id varchar(100),
    survey_id varchar(100),
    system_company_id varchar(255)
);

CREATE TABLE dbo.t_sync_log (
    contents text,
    direction varchar(255),
    package_id varchar(100),
    route_id varchar(100),
    sale_employee_id varchar(100),
    system_company_id varchar(100)
);

CREATE TABLE dbo.t_system_company (
    system_company_id varchar(100),
    description text,
    expiration_day numeric,
    group_id varchar(100),
    level_id varchar(100),
    password_length numeric,
    user_db varchar(255),
    PRIMARY KEY (system_company_id)
);

CREATE TABLE dbo.t_system_company_x_route (
    route_id varchar(100),
    system_company_id varchar(100)
);

CREATE TABLE dbo.t_task (
    system_company_id varchar(100),
    task_id varchar(100),
    description text,
    PRIMARY KEY (system_company_id, task_id)
);

CREATE TABLE dbo.t_task_x_route (
    route_id varchar(100),
    system_company_id varchar(100),
    task_id varchar(100)
);

CREATE TABLE dbo.t_tax (
    system_company_id varchar(100),
    tax_id varchar(100),
    account varchar(255),
    amount numeric,
    category varchar(255),
    defaultmonto varchar(255),
    description text,
    desde varchar(255),
    effective_date timestamp(3),
    hasta varchar(255),
    locked varchar(10),
    rate numeric,
    PRIMARY KEY (system_company_id, tax_id)
);

CREATE TABLE dbo.t_tax_x_t_customer (
    customer_id varchar(100),
    system_company_id varchar(100),
    tax_id varchar(100)
);

CREATE TABLE dbo.t_tax_x_t_item (
    item_id varchar(100),
    system_company_id varchar(100),
    tax_id varchar(100)
);

CREATE TABLE dbo.t_todo_list (
    description text,
    priority numeric,
    sequence numeric,
    system_company_id varchar(100),
    task_id varchar(100),
    type varchar(100)
);

CREATE TABLE dbo.t_type_pymt_x_cust (
    customer_id varchar(100),
    system_company_id varchar(100),
    type_payment_id varchar(100)
);

CREATE TABLE dbo.t_ubicaciones_x_bodega (
    warehouse_des varchar(255),
    warehouse_id varchar(100)
);

CREATE TABLE dbo.t_user (
    user_id varchar(100),
    email_address text,
    first_name varchar(255),
    last_name varchar(255),
    locked varchar(255),
    mmt_code varchar(100),
    password varchar(255),
    user_type varchar(255),
    vendedor_id varchar(100),
    PRIMARY KEY (user_id)
);

CREATE TABLE dbo.t_user_allocation (
    main_user_id varchar(100),
    secondary_user_id varchar(100)
);

CREATE TABLE dbo.t_user_x_t_system_company (
    system_company_id varchar(255),
    user_id varchar(100),
    role_id varchar(255),
    role_type varchar(255),
    PRIMARY KEY (system_company_id, user_id)
);

CREATE TABLE dbo.t_vehicle (
    system_company_id varchar(100),
    vehicle_id varchar(100),
    comments text,
    current_kilometrage numeric,
    description text,
    start_kilometrage numeric,
    status_2 varchar(255),
    PRIMARY KEY (system_company_id, vehicle_id)
);

CREATE TABLE dbo.t_version (
    static_id numeric,
    min_version numeric,
    PRIMARY KEY (static_id)
);

CREATE TABLE dbo.t_volume_discount (
    amount numeric,
    card_code varchar(100),
    cardcode varchar(255),
    department varchar(255),
    discount numeric,
    from_date timestamp(3),
    fromdate timestamp(3),
    item_code varchar(100),
    itemid varchar(255),
    linenum varchar(255),
    listnum varchar(255),
    price numeric,
    slpcode varchar(255),
    to_date timestamp(3),
    todate timestamp(3)
);

CREATE TABLE dbo.t_volume_x_list (
    list_num varchar(100)
);

CREATE TABLE dbo.t_vw_bodega (
    contingencia_al numeric,
    contingencia_del numeric,
    vendedor varchar(255)
);

CREATE TABLE dbo.t_warehouse_x_route (
    route_id varchar(100),
    whs_code varchar(100)
);

CREATE TABLE dbo.tbl_esfa_fac_det (
    litm varchar(255),
    uorg numeric,
    vr02 varchar(255)
);

CREATE TABLE dbo.tbl_esfa_fac_enc (
    eddt timestamp(3),
    ev01 varchar(255),
    vr02 varchar(255)
);

CREATE TABLE dbo.tbl_listaprecios (
    cantidaddel numeric,
    id varchar(100)
);

CREATE TABLE dbo.tbl_listapreciosdepartamentos (
    departamento varchar(255),
    id varchar(100)
);

CREATE TABLE dbo.units (
    description text,
    scale numeric,
    unit_of_measure varchar(255)
);

CREATE TABLE dbo.v_activity (
    card_code varchar(100),
    closed varchar(255)
);

CREATE TABLE dbo.v_bom (
    id varchar(100)
);

CREATE TABLE dbo.v_bom_row (
    id varchar(100)
);

CREATE TABLE dbo.v_consignment_stock (
    customer_id varchar(100),
    initial_on_hand numeric,
    item_id varchar(100),
    lot_id varchar(100),
    on_hand numeric,
    system_company_id varchar(100),
    warehouse_id varchar(100)
);

CREATE TABLE dbo.v_contactos (
    cel1 varchar(255),
    contact_address text,
    contact_dsc text,
    contact_id varchar(100),
    customer_id varchar(100),
    system_company_id varchar(100),
    tel1 varchar(255)
);

CREATE TABLE dbo.v_customer_pop (
    customer_id varchar(100),
    description text,
    initial_date timestamp(3),
    initial_on_hand numeric,
    item_id varchar(100),
    last_date timestamp(3),
    lot_id varchar(100),
    on_hand numeric,
    operation_id varchar(100),
    status varchar(10),
    system_company_id varchar(100),
    user_id varchar(100),
    warehouse_id varchar(100)
);

CREATE TABLE dbo.v_equipment_card (
    customer varchar(255)
);

CREATE TABLE dbo.v_inventory_list_detail_erp (
    conteo_articulo varchar(255),
    counted numeric,
    doc_entry numeric,
    doc_status varchar(255),
    group_um varchar(255),
    is_new varchar(10),
    is_recipe varchar(10),
    is_visible varchar(10),
    item_desc varchar(255),
    item_id varchar(100),
    open_qty numeric,
    prct_merma varchar(255),
    qty_product numeric,
    serie_type varchar(100),
    status varchar(255),
    system_company_id varchar(100),
    unit_m varchar(255)
);

CREATE TABLE dbo.v_inventory_list_erp (
    cancel_date timestamp(3),
    canceled varchar(10),
    card_name varchar(255),
    date timestamp(3),
    doc_entry numeric,
    doc_num numeric,
    doc_status varchar(255),
    doc_type varchar(100),
    from_warehouse_id varchar(100),
    printed varchar(10),
    remarks text,
    serie_id varchar(100),
    serie_type varchar(100),
    status varchar(255),
    system_company_id varchar(100),
    to_warehouse_id varchar(100),
    update_date timestamp(3),
    user_id varchar(100),
    warehouse_user varchar(255)
);

CREATE TABLE dbo.v_lots_x_item (
    item_id varchar(100),
    lot_number varchar(100),
    quantity numeric,
    whscode varchar(100)
);

CREATE TABLE dbo.v_order_service_call (
    assignee varchar(255),
    call_id varchar(100),
    customer varchar(255),
    customer_name varchar(255),
    description text,
    item_code varchar(100),
    item_name varchar(255),
    object_type varchar(100),
    status varchar(10),
    subject varchar(255),
    system_company_id varchar(100)
);

CREATE TABLE dbo.v_recipe_detail_erp (
    cant_base varchar(255),
    childnum numeric,
    code varchar(100),
    father varchar(255),
    prc_merma varchar(255),
    quantity numeric,
    warehouse varchar(255)
);

CREATE TABLE dbo.v_recipe_erp (
    code varchar(100),
    description text,
    qauntity varchar(255),
    unit_m varchar(255),
    warehouse varchar(255)
);

CREATE TABLE dbo.v_sale_order_erp (
    address text,
    card_code varchar(100),
    card_name varchar(255),
    comments text,
    doc_date timestamp(3),
    doc_due_date timestamp(3),
    doc_entry numeric,
    doc_num numeric,
    doc_total numeric,
    object_type varchar(100),
    series varchar(100),
    system_company_id varchar(100)
);

CREATE TABLE dbo.v_sale_order_row (
    acct_code varchar(100),
    base_entry numeric,
    base_line numeric,
    base_open_qty numeric,
    base_qty numeric,
    base_ref varchar(255),
    base_type varchar(100),
    brand_dsc text,
    brand_id varchar(100),
    commission numeric,
    currency varchar(255),
    description text,
    disc_prcnt numeric,
    doc_entry numeric,
    family_dsc text,
    family_id varchar(100),
    flavor_dsc text,
    flavor_id varchar(100),
    item_code varchar(100),
    line_num numeric,
    line_status varchar(10),
    line_total numeric,
    open_qty numeric,
    open_sum numeric,
    open_sum_fc numeric,
    price numeric,
    promotional varchar(255),
    quantity numeric,
    rate numeric,
    selling_qty numeric,
    selling_um varchar(255),
    ship_date timestamp(3),
    slp_code varchar(100),
    stock_um varchar(255),
    system_company_id varchar(100),
    target_entry numeric,
    target_type varchar(100),
    tax_code varchar(100),
    tax_status varchar(10),
    tax_type varchar(100),
    total_frgn numeric,
    vat_prcnt numeric,
    vat_sum numeric,
    vat_sum_frgn numeric,
    whs_code varchar(100),
    PRIMARY KEY (system_company_id, doc_entry, line_num)
);

CREATE TABLE dbo.v_sale_order_row_erp (
    base_line numeric,
    base_type varchar(100),
    description text,
    doc_entry numeric,
    item_code varchar(100),
    line_total numeric,
    price numeric,
    quantity numeric
);

CREATE TABLE dbo.v_serie (
    address text,
    company_name1 varchar(255),
    company_name2 varchar(255),
    initial_number numeric,
    last_number numeric,
    locked varchar(10),
    name varchar(255),
    next_number numeric,
    nit varchar(255),
    patente varchar(255),
    phones varchar(255),
    prefix_string varchar(255),
    remark text,
    resolution_date timestamp(3),
    resolution_number numeric,
    serie_id varchar(100),
    serie_type varchar(255),
    suffix_string varchar(255),
    system_company_id varchar(100),
    vendor_id varchar(100),
    year_end_closing varchar(255)
);

CREATE TABLE dbo.v_serie_x_t_route (
    route_id varchar(100),
    serie_id varchar(100),
    serie_type varchar(100),
    system_company_id varchar(100)
);

CREATE TABLE dbo.v_user (
    first_name varchar(255),
    last_name varchar(255),
    locked varchar(10),
    mmt_code varchar(100),
    password varchar(255),
    user_id varchar(100),
    user_type varchar(100)
);

CREATE TABLE dbo.v_user_x_system_company (
    role_type varchar(100),
    system_company_id varchar(100),
    user_id varchar(100)
);

CREATE TABLE dbo.veldara_innovaciones (
    custumer_id varchar(100),
    default_unit_price numeric,
    description text,
    sku varchar(100)
);

CREATE TABLE dbo.veldara_ofertas (
    custumer_id varchar(100),
    default_unit_price numeric,
    descuento numeric,
    description text,
    precio_normal numeric,
    sku varchar(100)
);

CREATE TABLE dbo.vw_lista_precios_articulos (
    codigo varchar(255),
    idlista varchar(255),
    preciolista numeric
);

CREATE TABLE dbo.vw_ocrd (
    cardcode varchar(255),
    departamento varchar(255),
    empresa numeric
);

-- The series with their company's name, as cls_invoicing (004) select_data lists them.
CREATE VIEW dbo.vw_resoluciones AS
SELECT a.*, a.serie_type AS serie_type_description, c.description AS system_company_description
  FROM dbo.t_serie a LEFT JOIN dbo.t_system_company c ON c.system_company_id = a.system_company_id;

CREATE TABLE dbo.vw_t_action_group (
    action_group_id varchar(100),
    condition_group_id varchar(100),
    description text,
    end_date timestamp(3),
    promo_id varchar(100),
    start_date timestamp(3),
    system_company_id varchar(100)
);

CREATE TABLE dbo.vw_t_action_group_detail (
    action_group_id varchar(100),
    action_type_id varchar(100),
    brand_description text,
    brand_id varchar(100),
    end_date timestamp(3),
    family_description text,
    family_id varchar(100),
    flavor_description text,
    flavor_id varchar(100),
    item_description text,
    item_id varchar(100),
    item_level varchar(255),
    item_type varchar(100),
    line_number numeric,
    max_value numeric,
    min_value numeric,
    plus_value numeric,
    promo_id varchar(100),
    start_date timestamp(3),
    system_company_id varchar(100),
    value varchar(255)
);

CREATE TABLE dbo.vw_t_condition_group (
    condition_group_id varchar(100),
    description text,
    end_date timestamp(3),
    group_type varchar(100),
    promo_id varchar(100),
    start_date timestamp(3),
    system_company_id varchar(100)
);

CREATE TABLE dbo.vw_t_condition_group_detail (
    brand_description text,
    brand_id varchar(100),
    condition_group_id varchar(100),
    condition_type_id varchar(100),
    end_date timestamp(3),
    family_description text,
    family_id varchar(100),
    flavor_description text,
    flovor_id varchar(100),
    item_description text,
    item_id varchar(100),
    item_level varchar(255),
    item_type varchar(100),
    line_number numeric,
    max_value numeric,
    min_value numeric,
    promo_id varchar(100),
    start_date timestamp(3),
    system_company_id varchar(100),
    value varchar(255)
);

CREATE TABLE dbo.vw_t_promo (
    description text,
    end_date timestamp(3),
    exclusive varchar(10),
    message text,
    name varchar(255),
    promo_id varchar(100),
    radom varchar(255),
    show_reminder varchar(255),
    start_date timestamp(3),
    system_company_id varchar(100),
    type_2 varchar(255)
);

CREATE TABLE dbo.vw_t_promo_x_t_channel (
    channel_id varchar(100),
    promo_id varchar(100),
    system_company_id varchar(100)
);

CREATE TABLE dbo.vw_t_promo_x_t_customer (
    customer_id varchar(100),
    promo_id varchar(100),
    system_company_id varchar(100),
    system_company_id2 varchar(255)
);

CREATE TABLE dbo.vw_t_promo_x_t_group (
    group_id varchar(100),
    level_id varchar(100),
    promo_id varchar(100),
    system_company_id varchar(100)
);

CREATE TABLE dbo.vw_t_promo_x_t_route (
    promo_id varchar(100),
    route_id varchar(100),
    system_company_id varchar(255)
);

CREATE TABLE dbo.vw_warranty (
    item_id varchar(100),
    month_apportionment numeric,
    price numeric,
    warranty_months numeric,
    waste_amount numeric
);

-- ---------------------------------------------------------------------------------------
-- The product's own dbo functions (not SQL Server built-ins), as the SQL calls them after
-- 002_Cytenor/src/Data/Dialects/MSSQL.vb Transform:
--   #trim#/#TRIM#                 -> dbo.trim(x)                  (~600 call sites, columns and 'literals')
--   #TO_CHAR#/#to_char#           -> dbo.to_char(x)               (one argument: numbers such as no_doc,
--                                                                   approved_qty, initial_number)
--   #TRUNC_TO_DATE#               -> dbo.TRUNCATE_DATE(x)         (dates: effective_date, change_date,
--                                    rate_date, create_date, ISNULL(doc_date, convert(datetime,1,103)),
--                                    dbo.STRING_TO_DATE(...); and a number: qty * {userDB}.CONVERT(...)
--                                    in WsEsfaMobile38.StockRequests.asmx.cs)
--   #STRING_TO_DATE#              -> dbo.STRING_TO_DATE('dd-mm-yyyy', 103) (DarFechaActual, fin de dia,
--                                    calendario; cls_invoicing also with a date column and 103)
--   #DATE_TO_STRING#              -> dbo.DATE_TO_STRING('MM-dd-yyyy', 103) (cls_invoicing.vb; the result is
--                                    compared BETWEEN with dates, so here it returns a timestamp)
--   #to_hh24miss#                 -> dbo.TO_HH24MISS(x)           (dialect only; no call site found)
--   dbo.FN_INICIODIA_CHECK('ruta')                                (WsEsfa3_8A validar_fin_de_dia: the text
--                                    is handed back to the device as is: 'MSG|...' or 'ERR|...')
--   {userDB}.CONVERT('part', 'from_um', 'FARDO')                  (WsEsfaMobile38.StockRequests.asmx.cs: unit
--                                    conversion factor of a part, read from part_units_conv)
-- ---------------------------------------------------------------------------------------

CREATE OR REPLACE FUNCTION dbo.trim(p text) RETURNS text
LANGUAGE sql IMMUTABLE AS $$ SELECT btrim(p) $$;

CREATE OR REPLACE FUNCTION dbo.trim(p numeric) RETURNS text
LANGUAGE sql IMMUTABLE AS $$ SELECT btrim(p::text) $$;

CREATE OR REPLACE FUNCTION dbo.trim(p timestamp) RETURNS text
LANGUAGE sql IMMUTABLE AS $$ SELECT p::text $$;

CREATE OR REPLACE FUNCTION dbo.to_char(p numeric) RETURNS varchar
LANGUAGE sql IMMUTABLE AS $$ SELECT p::text $$;

CREATE OR REPLACE FUNCTION dbo.to_char(p text) RETURNS varchar
LANGUAGE sql IMMUTABLE AS $$ SELECT p $$;

CREATE OR REPLACE FUNCTION dbo.to_char(p timestamp) RETURNS varchar
LANGUAGE sql IMMUTABLE AS $$ SELECT pg_catalog.to_char(p, 'DD/MM/YYYY') $$;

CREATE OR REPLACE FUNCTION dbo.truncate_date(p timestamp) RETURNS timestamp
LANGUAGE sql IMMUTABLE AS $$ SELECT date_trunc('day', p) $$;

CREATE OR REPLACE FUNCTION dbo.truncate_date(p numeric) RETURNS numeric
LANGUAGE sql IMMUTABLE AS $$ SELECT trunc(p) $$;

-- style 103: dd/mm/yyyy (the product writes dd-mm-yyyy); 121: yyyy-mm-dd hh:mi:ss.mmm
CREATE OR REPLACE FUNCTION dbo.string_to_date(p text, style integer DEFAULT 103) RETURNS timestamp
LANGUAGE plpgsql IMMUTABLE AS $$
BEGIN
    IF p IS NULL OR btrim(p) = '' THEN
        RETURN NULL;
    END IF;
    IF style = 103 THEN
        RETURN to_timestamp(translate(btrim(p), '/.', '--'), 'DD-MM-YYYY HH24:MI:SS')::timestamp;
    ELSIF style = 101 THEN
        RETURN to_timestamp(translate(btrim(p), '/.', '--'), 'MM-DD-YYYY HH24:MI:SS')::timestamp;
    END IF;
    RETURN btrim(p)::timestamp;
END $$;

CREATE OR REPLACE FUNCTION dbo.string_to_date(p timestamp, style integer DEFAULT 103) RETURNS timestamp
LANGUAGE sql IMMUTABLE AS $$ SELECT p $$;

-- Called with month-first text ('MM-dd-yyyy', see cls_invoicing.vb) and compared with dates.
CREATE OR REPLACE FUNCTION dbo.date_to_string(p text, style integer DEFAULT 103) RETURNS timestamp
LANGUAGE sql IMMUTABLE AS $$
    SELECT CASE WHEN p IS NULL OR btrim(p) = '' THEN NULL
                ELSE to_timestamp(translate(btrim(p), '/.', '--'), 'MM-DD-YYYY HH24:MI:SS')::timestamp END
$$;

-- With a real date it gives the text in the style (103 dd/mm/yyyy, 121 yyyy-mm-dd hh:mi:ss.mmm).
CREATE OR REPLACE FUNCTION dbo.date_to_string(p timestamp, style integer DEFAULT 103) RETURNS varchar
LANGUAGE sql IMMUTABLE AS $$
    SELECT CASE style WHEN 121 THEN pg_catalog.to_char(p, 'YYYY-MM-DD HH24:MI:SS.MS')
                      WHEN 101 THEN pg_catalog.to_char(p, 'MM/DD/YYYY')
                      ELSE pg_catalog.to_char(p, 'DD/MM/YYYY') END
$$;

CREATE OR REPLACE FUNCTION dbo.to_hh24miss(p timestamp) RETURNS varchar
LANGUAGE sql IMMUTABLE AS $$ SELECT pg_catalog.to_char(p, 'HH24MISS') $$;

-- Start-of-day check for a route (validar_fin_de_dia hands the text back to the device).
-- Guess from the callers: the day may be worked only if the route has not registered its end of
-- day for today in t_endday_x_route (NotificarFinDia writes that row).
CREATE OR REPLACE FUNCTION dbo.fn_iniciodia_check(p_route_id varchar) RETURNS varchar
LANGUAGE plpgsql STABLE AS $$
BEGIN
    IF NOT EXISTS (SELECT 1 FROM dbo.t_route WHERE route_id = p_route_id) THEN
        RETURN 'ERR|No existe la ruta ' || coalesce(p_route_id, '');
    END IF;
    IF EXISTS (SELECT 1 FROM dbo.t_endday_x_route
               WHERE route_id = p_route_id AND date_trunc('day', date_ended) = current_date) THEN
        RETURN 'ERR|La ruta ' || p_route_id || ' ya registro el fin de dia de hoy';
    END IF;
    RETURN 'MSG|OK';
END $$;

-- {userDB}.CONVERT(part_id, from_um, to_um): conversion factor between two units of a part.
CREATE OR REPLACE FUNCTION dbo.convert(p_part_id varchar, p_from_um varchar, p_to_um varchar) RETURNS numeric
LANGUAGE sql STABLE AS $$
    SELECT CASE WHEN btrim(p_from_um) = btrim(p_to_um) THEN 1::numeric
                ELSE coalesce(
                    (SELECT c.conversion_factor FROM dbo.part_units_conv c
                      WHERE c.part_id = p_part_id AND c.from_um = p_from_um AND c.to_um = p_to_um LIMIT 1),
                    (SELECT 1 / nullif(c.conversion_factor, 0) FROM dbo.part_units_conv c
                      WHERE c.part_id = p_part_id AND c.from_um = p_to_um AND c.to_um = p_from_um LIMIT 1),
                    1::numeric) END
$$;

-- The ERP's collections report behind the linked server of WsEsfa3Braretia consultar_cuentas
-- (openquery([srv], 'EXEC [base2010].dbo.SP_Detalle_Cobros ''inicio'', ''fin'', slpCode'); the
-- stand-in runs it in this database): the receipts of a salesperson between two dates, from the
-- ERP's rows in t_detalle_cobros.
CREATE TABLE dbo.t_detalle_cobros (
    cardname varchar(255),
    cardcode varchar(100),
    docdate timestamp(3),
    no_fact1 varchar(100),
    no_fact2 varchar(100),
    "valor de fact" numeric,
    "cod vendedor" numeric,
    vendedor varchar(255),
    "#abono" varchar(100),
    "desc" numeric,
    devol numeric,
    "imp.nc" numeric,
    "cheque post" numeric,
    "cheque fech" numeric,
    efectivo numeric
);

CREATE OR REPLACE FUNCTION dbo.sp_detalle_cobros(p_fecha_inicio text, p_fecha_fin text, p_slp_code numeric)
RETURNS SETOF dbo.t_detalle_cobros LANGUAGE sql STABLE AS $$
    SELECT * FROM dbo.t_detalle_cobros
     WHERE "cod vendedor" = p_slp_code
       AND docdate >= dbo.tsql_todatetime(p_fecha_inicio, -1)
       AND docdate < dbo.tsql_todatetime(p_fecha_fin, -1) + interval '1 day'
     ORDER BY docdate, "#abono"
$$;
