/* Stand-in for the Windows user32 library (not that library): under Mono on Linux the suite's
   P/Invoke calls into user32 land here. Only the calls the suite makes are present.
   GetAsyncKeyState: the console host has no keyboard of its own, so no key reads as held down. */
short GetAsyncKeyState(int vKey)
{
    (void)vKey;
    return 0;
}
