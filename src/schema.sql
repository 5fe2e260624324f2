-- The launcher's update database (SQL Server): the updates of each licence, and the files of each update.
CREATE TABLE lanrania_com_ant.tech_update_aplicacion (
    upapp_id INT NOT NULL,
    techlic_codigo NVARCHAR(50) NOT NULL
);

CREATE TABLE lanrania_com_ant.tech_update_aplicacion_archivo (
    upapp_id INT NOT NULL,
    upappa_descripcion NVARCHAR(200) NOT NULL,
    upappa_nombre_archivo NVARCHAR(200) NOT NULL,
    upappa_url_descarga NVARCHAR(500) NOT NULL
);
