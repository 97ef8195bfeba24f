Namespace ZenleNor.Controls

  ''' <summary>
  ''' Internal bridge that supplies control runtime services to DRAVOLIO controls owned by
  ''' an application form.
  ''' </summary>
  Friend Interface IMASControlRuntimeServicesConsumer

    ''' <summary>
    ''' The interface is IMASControlRuntimeServicesConsumer, whatever this file's ServiceHost name
    ''' suggests.
    ''' </summary>
    Sub BindControlRuntimeServices(ByVal services As DRAVOLIOControlRuntimeServices)

  End Interface

End Namespace
