namespace WcfHarvestServiceLibrary.My
{
}
