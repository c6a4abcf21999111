-- Base de acceso: sucursales autorizadas por empresa y su clave de comunicación.
CREATE TABLE tblSucursal (Empresa INTEGER, Sucursal INTEGER, Clave TEXT);
