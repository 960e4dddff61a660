* A small plant: choose production x and y and whether to run a second shift s
* to make the most profit z.
Positive Variables x, y;
Binary Variable s;
Integer Variable crews;
Variable z;
Equations profit, labour, demand, quality;
x.up = 40; x.l = 10;
y.l = 5;
crews.up = 4; crews.l = 2;
profit.. z =e= 12*x + 9*y - 0.1*sqr(x) - 30*s - 15*crews;
labour.. 2*x + 3*y =l= 60 + 40*s;
demand.. x + y =g= 10;
quality.. sqrt(x*y) + log(1 + x) =e= crews + 6;
Model plant /all/;
Solve plant using nlp maximizing z;
