-- Tablas que lee y escribe el programa (catálogos Calrireleventos y Calrirel2).
-- En SQL Server las columnas INTEGER PRIMARY KEY se declaran IDENTITY(1,1): es el número propio de
-- cada fila, que la base de datos asigna al insertar.

CREATE TABLE Trabajadores (
    IDTrabajador INTEGER PRIMARY KEY,
    Trabajador NVARCHAR(100) NOT NULL,
    Nivel INT,
    Activo BIT,
    Telefono NVARCHAR(20),
    Email NVARCHAR(100),
    Usuario NVARCHAR(50) NOT NULL,
    Pass NVARCHAR(50) NOT NULL
);

CREATE TABLE ControlAcceso (
    CAID INTEGER PRIMARY KEY,
    CAIDTrabajador INT NOT NULL,
    CAFecha DATETIME NOT NULL,
    CAVersion NVARCHAR(20)
);

CREATE TABLE productos (
    IDProducto INTEGER PRIMARY KEY,
    Nombre NVARCHAR(100) NOT NULL,
    Precio DECIMAL(10, 2) NOT NULL,
    IDCategoria INT NOT NULL,
    EnUso BIT NOT NULL,
    ConCombinado BIT NOT NULL,
    Imagen IMAGE
);

-- TZEstado: 0 vigente, 1 cancelado (TZMotivo guarda el motivo).
CREATE TABLE trazas (
    TZID INTEGER PRIMARY KEY,
    TZTicket INT NOT NULL,
    TZIDProducto INT NOT NULL,
    TZCantidad INT NOT NULL,
    TZPrecio DECIMAL(10, 2) NOT NULL,
    TZTotal DECIMAL(10, 2) NOT NULL,
    TZIDTrabajador INT,
    TZFecha DATETIME NOT NULL,
    TZEstado INT NOT NULL DEFAULT 0,
    TZMotivo NVARCHAR(200)
);
