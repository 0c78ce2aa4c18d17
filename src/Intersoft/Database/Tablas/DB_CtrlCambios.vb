Imports PocketPC.Intersoft.Database.FileControl


Namespace Intersoft.Database.Tablas


End Namespace
