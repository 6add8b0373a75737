/* placeholder */
int aygshell_placeholder(void) { return 0; }
