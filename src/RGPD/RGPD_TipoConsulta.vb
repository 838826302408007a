' Defines the RGPD_TipoConsulta enumeration with two members, ConsultaAoTitular and
' ConsultaDoUtilizador.
Namespace RGPD

Public Enum RGPD_TipoConsulta
  ConsultaAoTitular
  ConsultaDoUtilizador
End Enum

End Namespace
