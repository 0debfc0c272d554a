-- Tables the program reads and writes (catalogs Calrireleventos and Calrirel2).
-- On SQL Server declare the INTEGER PRIMARY KEY columns IDENTITY(1,1): the row's own number, which
-- the database assigns on insert.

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

-- TZEstado: 0 standing, 1 cancelled (TZMotivo holds the reason).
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
