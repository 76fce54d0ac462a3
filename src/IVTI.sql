-- IVTI catalogue: the tables that VLAN reads, with the columns that it reads, filters, joins or
-- orders on. Plain SQL that SQL Server and SQLite both take.
-- The *_binario_txt, IP_Host_U_txt and ipbin_txt columns hold an address as 32 characters of 0
-- and 1 (what ConvertirABinario gives), so that text comparison follows address order.

CREATE TABLE T_UBICACIONESSAP (
    Cod_UbicacionSAP_txt NVARCHAR(20) NOT NULL PRIMARY KEY,
    Nombre_Ubicacion_txt NVARCHAR(100)
);

CREATE TABLE T_VLAN (
    Cod_VLAN_int INT NOT NULL PRIMARY KEY,
    vlan_id_int INT NOT NULL,
    Cod_UbicacionesSap_txt NVARCHAR(20) REFERENCES T_UBICACIONESSAP (Cod_UbicacionSAP_txt),
    DESCRIPCION_txt NVARCHAR(200),
    IP_RED_txt NVARCHAR(15),
    IP_RED_binario_txt NVARCHAR(32),
    MASK_cidr_int INT,
    MASK_txt NVARCHAR(15),
    IP_DEC_Host_P_txt NVARCHAR(15),
    IP_DEC_Host_U_txt NVARCHAR(15),
    IP_Host_U_txt NVARCHAR(32),
    IP_DEC_Broadcast_txt NVARCHAR(15),
    DefaultGateway_txt NVARCHAR(15),
    BackupGateway_txt NVARCHAR(15)
);

CREATE TABLE T_Firewalls (
    Cod_Firewall INT NOT NULL PRIMARY KEY,
    Nombre_Origen_Firewall NVARCHAR(100)
);

CREATE TABLE T_Firewall_VLAN (
    cod_firewall INT NOT NULL REFERENCES T_Firewalls (Cod_Firewall),
    Cod_VLAN_int INT NOT NULL REFERENCES T_VLAN (Cod_VLAN_int),
    Interface_Firewall NVARCHAR(50),
    Tipo_Firewall NVARCHAR(50),
    fecha_info DATETIME
);

-- In the catalogue a view of the servers' addresses; here in its plainest form, a table with the
-- columns that VLAN selects, filters and orders on.
CREATE TABLE [V_AP02_Host-IP_4_Consola] (
    Cod_VLAN_int INT NOT NULL,
    hostname_txt NVARCHAR(100),
    aliascompleto_txt NVARCHAR(100),
    ip_txt NVARCHAR(15),
    ipbin_txt NVARCHAR(32),
    NOMBRE_COMPLETO_txt NVARCHAR(200)
);

CREATE TABLE T_AUTORIZACIONES (
    Cod_Usuario_int INT NOT NULL,
    Cod_Operacion_int INT NOT NULL
);
