namespace WelraVan
{
}
