/* Stand-in for the phone app's PS.dll: the phone line is a device, so LineInit only answers 0. */
int LineInit(int hWnd)
{
    return 0;
}
