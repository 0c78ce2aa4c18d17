Namespace Intersoft.Database.Tablas


End Namespace
