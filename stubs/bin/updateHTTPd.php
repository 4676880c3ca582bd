<?php
// Stand-in for the install's updateHTTPd.php and (linked) updateHTTPssl.php: rewrites the Listen
// lines of the Apache config file given first, to localhost only when the last argument is
// "127.0.0.1", else to every address.
$conf = $argv[1];
$local = end($argv) == "127.0.0.1";
if (!is_file($conf)) { fwrite(STDERR, "no such file: $conf\n"); exit(1); }
$text = preg_replace_callback('/^Listen\s+(?:[0-9.]+:)?(\d+)\s*$/m',
    function ($m) use ($local) { return "Listen " . ($local ? "127.0.0.1:" : "") . $m[1]; },
    file_get_contents($conf));
exit(file_put_contents($conf, $text) === false ? 1 : 0);
