namespace ObriTra.Function
{
    // FrmUpdatePerson imports this namespace; nothing of it is used there.
}
