namespace DravaZa
{
  //
  // - Result of call one rest to device

  public delegate void RestDeviceResultHandler(RestDeviceResult parRestDeviceResult); // callback function result 
}
