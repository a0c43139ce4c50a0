// Both dorrador.Sys.Data and dorrador.Sys.Main declare PublicEnums; the adapters mean the data layer's.
global using PublicEnums = dorrador.Sys.Data.PublicEnums;
